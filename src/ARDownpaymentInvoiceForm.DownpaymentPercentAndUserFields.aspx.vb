' Code-behind for the AR down-payment invoice form. It scales invoice totals by a down-payment
' percentage, fills dimension codes on grid lines from a search popup, and lists print layouts as
' links. It also builds user-defined field controls for the header and the lines from the OUDF and
' UDF1 tables, and fills the warehouse and address drop-downs. Every query is built as a string,
' with each text value passed through EscapeSqlValue and run by BasePage.GetSQLQuery against the
' database named in Session("dbName"). Line UDFs need two steps in order: CreateLineUDF adds the
' grid columns at panel Init, and gvlist_RowCreated later finds those columns by header text to
' place the controls.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data
Imports MySql.Data.MySqlClient

Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Checks the input in three steps and stops at the first failure: pending header changes, a
    ''' non-numeric percent, or a percent outside the range. Only when all pass does it scale the
    ''' totals.
    ''' </summary>
    Protected Sub btnApplyDP_Click(sender As Object, e As EventArgs) Handles btnApplyDP.Click
        ' An enabled Apply Changes button means edits are not yet applied, and the scaling must
        ' run on the applied totals.
        If btnApplyChanges.Enabled Then
            ShowPopupMessage("Kindly click the Apply Changes first before applying a downpayment.", "Required")
            Exit Sub
        End If
        If Not IsNumeric(txtDownPaymentPercent.Text) Then
            ShowPopupMessage("Please enter a valid numeric value for DPM %", "Invalid Entry!")
            Exit Sub
        End If
        ' Accepts any value above 0 up to 100, so 0.5 passes and 0 or 150 is rejected.
        If CDbl(txtDownPaymentPercent.Text) > 100 Or CDbl(txtDownPaymentPercent.Text) <= 0 Then
            ShowPopupMessage("Please enter a value from 1 to 100 for DPM %", "Invalid Entry!")
            Exit Sub
        Else
            ' ApplyDPM scales the current field values in place, so a second call would scale them
            ' again. Disabling the button stops a repeat on this page.
            ApplyDPM()
            btnApplyDP.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Turns the full invoice figures into down-payment figures using txtDownPaymentPercent. The
    ''' percent must already be numeric, because the caller has checked it.
    ''' </summary>
    Public Sub ApplyDPM()
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            ' The down payment comes from the total before discount, which is not itself changed.
            ' For example, a total of 10000 at 30% gives 3,000.00.
            txtDownPayment.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) * (CDbl(txtDownPaymentPercent.Text) / 100), 2)
        Else
            ' A non-numeric total resets both the total and the down payment to 0.
            txtTotalBeforeDiscount.Text = 0
            txtDownPayment.Text = 0
        End If

        If IsNumeric(txtTax.Text) Then
            ' Tax, withholding tax and total due are replaced by their scaled values. At 30%, a
            ' tax of 1200 becomes 360.00.
            txtTax.Text = FormatNumber(CDbl(txtTax.Text) * (CDbl(txtDownPaymentPercent.Text) / 100), 2)
        Else
            txtTax.Text = 0
        End If

        If IsNumeric(txtWtaxAmount.Text) Then
            txtWtaxAmount.Text = FormatNumber(CDbl(txtWtaxAmount.Text) * (CDbl(txtDownPaymentPercent.Text) / 100), 2)
        Else
            txtWtaxAmount.Text = 0
        End If

        If IsNumeric(txtTotalPaymentDue.Text) Then
            txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalPaymentDue.Text) * (CDbl(txtDownPaymentPercent.Text) / 100), 2)
        Else
            txtTotalPaymentDue.Text = 0
        End If
        ' Shows the percent that was applied, as typed.
        lblDPM.Text = txtDownPaymentPercent.Text
    End Sub

    ''' <summary>
    ''' Searches cost centers of one dimension and shows the results in the popup grid. Codes match
    ''' as a prefix and names match as a substring, and results are sorted by name.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        ' txtRow is sent back as the iRow column, so each result row carries the index of the
        ' gvList line that asked for it. OnSelectedDimensionIndexChanged reads it later.
        sSQL = "select prcCode as prcCode, " &
               "       prcName, " &
               "       dimcode, " &
               "        '" & EscapeSqlValue(txtRow.Text) & "' as iRow " &
               " From costcenter " &
               " where (prcCode like '" & EscapeSqlValue(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " &
               "   or prcName like '%" & EscapeSqlValue(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " &
               "   and dimcode='" & EscapeSqlValue(txtDimCode.Text) & "' " &
               "Order by prcName "

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Opens the search popup on the client after the grid has been bound.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Writes the chosen cost-center code into the right dimension textbox of the gvList line that
    ''' started the search.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        ' Cell 0 holds the cost-center code.
        Dim valueID As String = gvDimensionList.SelectedRow.Cells(0).Text

        Dim lblDimcode As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblrow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' lblrow holds the iRow value from the search query. For example, iRow 2 with dimcode 3
        ' sets txtOcrCode3 on gvList row 2.
        Dim row As GridViewRow = gvList.Rows(lblrow.Text)
        Dim txtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' Only dimcodes 1 to 5 write a value. Any other dimcode leaves the line unchanged.
        Select Case lblDimcode.Text
            Case 1
                txtOcrCode.Text = valueID
            Case 2
                txtOcrCode2.Text = valueID
            Case 3
                txtOcrCode3.Text = valueID
            Case 4
                txtOcrCode4.Text = valueID
            Case 5
                txtOcrCode5.Text = valueID
        End Select

        ' Unbinds and hides the result grid, then closes the popup on the client.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Rebuilds the print drop-down from the active layouts for this module and the chosen document
    ''' type.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim bp As New BasePage
        Dim dtPrint As New DataTable
        Dim sSQL As String = ""
        Dim liPrint As String = ""
        ' Clearing the list first stops repeated calls from adding the same links twice.
        ulPrint.Controls.Clear()

        sSQL = "SELECT layoutID, " &
               "        layoutName" &
               " FROM RPTLOUT" &
               " Where isActive=1 " &
               "     and moduleID = '" & AccessModule.AccessModuleID.ARDownpaymentInvoice & "' " &
               "     and docType = '" & EscapeSqlValue(Mid(cboDocType.SelectedValue, 1, 1)) & "' "

        dtPrint = bp.GetSQLQuery(sSQL, Session("dbName"))

        For Each r In dtPrint.Rows
            ' Each link opens PrintReportForm in a new window with the module, layout ID and
            ' current transaction number, from Session("transNo"), in the query string.
            liPrint = "<li style='padding-6'> " &
                      "       <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & AccessModule.AccessModuleID.ARDownpaymentInvoice & "&l=" & r.Item("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " &
                      "         <div class='dropdown-message small'>" & r.Item("layoutName") & "</div> " &
                      "       </a> " &
                      "       <div class='dropdown-divider'></div>  " &
                      " </li> "

            ulPrint.Controls.Add(New LiteralControl(liPrint))
        Next
    End Sub

    ''' <summary>
    ''' Builds the UDF controls during Init, so the dynamic controls exist again on every postback.
    ''' This lets their posted values be restored. Nothing is built when no database is set in the
    ''' session.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) = "" Then Exit Sub
        CreateHeaderUDF()
        CreateLineUDF()
    End Sub

    ''' <summary>
    ''' Adds a labeled form group to pnlUDF for each active header UDF. validationType "N" gives a
    ''' textbox and "V" gives a drop-down. Any other type gets the label alone.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim dtTable As New DataTable
        Dim sTableID As String = ""

        dtTable = CustomFields(g_TableName)

        ' With no header UDFs, the main area takes the full width and the UDF area is hidden.
        If dtTable.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each r In dtTable.Rows
            Dim myDiv As HtmlGenericControl
            Dim myDivEle As HtmlGenericControl
            Dim myLabel As Label
            Dim myText As TextBox
            Dim myCombo As DropDownList

            myDiv = New HtmlGenericControl("div")
            ' IDs use aliasID with the prefixes txtU_, cboU_ and lblU_, so a value can be found
            ' again by the field's alias.
            myDiv.ID = "myDiv" & r.Item("aliasID")
            myDiv.Attributes.Add("class", "form-group")

            myLabel = New Label
            myLabel.ID = "lblU_" & r.Item("aliasID") & ""
            myLabel.Text = r.Item("descr")
            myLabel.Attributes.Add("for", "txtU_" & r.Item("aliasID"))
            myDiv.Controls.Add(myLabel)

            Select Case r.Item("validationType")
                Case "N"
                    myText = New TextBox
                    myText.ID = "txtU_" & r.Item("aliasID") & ""
                    myText.CssClass = "form-control"
                    myText.Text = ""

                    ' datatype A is single-line, T is multi-line, N is a number input and D is a
                    ' date input. A D field whose structuretype is T becomes a time input. Other
                    ' datatypes keep a plain textbox.
                    Select Case r.Item("datatype")
                        Case "A"
                            myText.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            myText.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            myText.Attributes.Add("type", "number")
                        Case "D"
                            Select Case r.Item("structuretype")
                                Case "D"
                                    myText.Attributes.Add("type", "date")
                                Case "T"
                                    myText.Attributes.Add("type", "time")
                                Case Else
                                    myText.Attributes.Add("type", "date")
                            End Select
                    End Select
                    myDiv.Controls.Add(myText)

                Case "V"
                    myCombo = New DropDownList
                    myCombo.ID = "cboU_" & r.Item("aliasID")
                    ' Fills the list from UDF1 before selecting the first entry.
                    PopulateDropDownUDF(myCombo, r.Item("tableID"), r.Item("FieldID"))
                    myCombo.CssClass = "form-control"
                    myCombo.SelectedIndex = 0

                    myDiv.Controls.Add(myCombo)

            End Select
            pnlUDF.Controls.Add(myDiv)
        Next
    End Sub

    ''' <summary>
    ''' Adds one TemplateField column to gvList for each active line UDF, titled with its descr.
    ''' gvlist_RowCreated relies on that title to find the column.
    ''' </summary>
    Public Sub CreateLineUDF()
        Dim dtTable As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        dtTable = CustomFields(g_TableNameLine)

        Dim gvTemplate As TemplateField

        If dtTable.Rows.Count > 0 Then

            For Each r In dtTable.Rows
                gvTemplate = New TemplateField
                gvTemplate.HeaderText = r.Item("descr")

                gvList.Columns.Add(gvTemplate)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns the active OUDF field definitions for one table ID. The table is empty when none
    ''' match, and callers use that to skip building controls.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "Select tableID, " &
                "       fieldID, " &
                "       aliasID, " &
                "       descr, " &
                "       datatype, " &
                "       structureType, " &
                "       typeSize, " &
                "       validationType, " &
                "       isActive, " &
                "       notNull" &
                " from OUDF" &
                " Where isActive = 1 " &
                "   and tableID = '" & EscapeSqlValue(tableID) & "' "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        Return dt
    End Function

    ''' <summary>
    ''' Clears the given list and fills it from UDF1 for the table and field, in indexID order. Each
    ''' item shows descr and carries fldvalue as its value.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "select fldvalue, " &
                "       descr " &
                "from UDF1 " &
                "where tableID='" & EscapeSqlValue(tableID) & "' " &
                "   and fieldID = '" & EscapeSqlValue(fieldID) & "' " &
                "Order by indexID "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboUDF.Items.Clear()
        For Each r In dt.Rows
            cboUDF.Items.Add(New ListItem(r.Item("descr"), r.item("fldvalue")))
        Next

    End Sub

    ''' <summary>
    ''' For each data row, puts a fresh control for every active line UDF into the column whose
    ''' header text equals the field's descr.
    ''' </summary>
    Protected Sub gvlist_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowCreated

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""


        If e.Row.RowType = DataControlRowType.DataRow Then

            ' The definitions and any drop-down values are queried again for every data row
            ' created.
            dt = CustomFields(g_TableNameLine)

            For Each r In dt.Rows
                Select Case r.Item("validationType")
                    Case "N"
                        Dim iCol As Integer = 0
                        Dim myText As TextBox
                        myText = New TextBox
                        myText.ID = "txtU_" & r.Item("aliasID")

                        Select Case r.Item("datatype")
                            Case "A"
                                myText.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                myText.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                myText.Attributes.Add("type", "number")
                            Case "D"
                                Select Case r.Item("structuretype")
                                    Case "D"
                                        myText.Attributes.Add("type", "date")
                                    Case "T"
                                        myText.Attributes.Add("type", "time")
                                    Case Else
                                        myText.Attributes.Add("type", "date")
                                End Select
                        End Select

                        ' Counts header cells to find the index of the matching column. The header
                        ' row exists already because it is created before the data rows.
                        For Each headCell As DataControlFieldCell In gvList.HeaderRow.Cells
                            If headCell.Text = r.Item("descr") Then
                                e.Row.Cells(iCol).Controls.Add(myText)
                            End If
                            iCol = iCol + 1
                        Next
                    Case "V"
                        Dim iCol As Integer = 0
                        Dim myCombo As DropDownList
                        myCombo = New DropDownList
                        myCombo.ID = "cboU_" & r.Item("aliasID")
                        PopulateDropDownUDF(myCombo, r.Item("tableID"), r.Item("FieldID"))
                        myCombo.SelectedIndex = 0

                        For Each headCell As DataControlFieldCell In gvList.HeaderRow.Cells
                            If headCell.Text = r.Item("descr") Then
                                e.Row.Cells(iCol).Controls.Add(myCombo)
                            End If
                            iCol = iCol + 1
                        Next
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the warehouse list with active warehouses sorted by name. A "Select warehouse" entry
    ''' with value "0" comes first.
    ''' </summary>
    Public Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "select warehouseCode,warehouseName " &
               "from Warehouse " &
               "where isactive=1 " &
               "Order by warehouseName "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each r In dt.Rows
            cboWarehouse.Items.Add(New ListItem(r.Item("warehouseName"), r.Item("warehouseCode")))
        Next
    End Sub

    ''' <summary>
    ''' Lists the customer's ship-to addresses. Each item uses the address text as both its label
    ''' and its value, after a placeholder with an empty value.
    ''' </summary>
    Public Sub PopulateShipToAddress(ByVal customerCode As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        ' Fetching ShipTo addresses based on customerCode and AddressType 'S'
        sSQL = "SELECT Address" &
               " FROM customeraddress" &
               " WHERE CardCode = '" & EscapeSqlValue(customerCode) & "' AND AdresType = 'S'"

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboShipTo.Items.Clear()
        cboShipTo.Items.Add(New ListItem("Select Ship To", ""))

        For Each r In dt.Rows
            cboShipTo.Items.Add(New ListItem(r.Item("Address"), r.Item("Address")))
        Next
    End Sub

    ''' <summary>
    ''' Lists the customer's bill-to addresses, type "B", in the same form as the ship-to list.
    ''' </summary>
    Public Sub PopulateBillToAddress(ByVal customerCode As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        ' Fetching BillTo addresses based on customerCode and AddressType 'B'
        sSQL = "SELECT Address" &
               " FROM customeraddress" &
               " WHERE CardCode = '" & EscapeSqlValue(customerCode) & "' AND AdresType = 'B'"

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboBillTo.Items.Clear()
        cboBillTo.Items.Add(New ListItem("Select Bill To", ""))

        For Each r In dt.Rows
            cboBillTo.Items.Add(New ListItem(r.Item("Address"), r.Item("Address")))
        Next
    End Sub

    ''' <summary>
    ''' Every text value in this file's queries goes through here before being placed inside single
    ''' quotes. Nothing becomes an empty string, and other values are escaped by
    ''' MySqlHelper.EscapeString.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value)
    End Function

End Class
