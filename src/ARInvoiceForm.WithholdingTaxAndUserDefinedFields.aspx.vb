' Manages the invoice's withholding-tax lines and builds its user-defined field controls. A search
' grid lists the tax codes linked to the customer, leaving out codes the current user has already
' added to the session's transaction. Ticked codes are inserted into InvoiceWTax with amounts
' worked out from the liable net or gross boxes. Those lines can then be deleted, or have their
' amounts edited and written back after a total check, and each handler ends by registering client
' script that shows or hides popups. The handlers share the Session keys dbName, transno and
' usercd. During panel Init, active OUDF definitions become header inputs and line-grid columns.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient
Imports VBDBHelper
Imports QCore

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Refreshes the result grid before the popup opens, so the client sees rows matching the
    ''' current search text.
    ''' </summary>
    Protected Sub btnSearchWTax_Click(sender As Object, e As EventArgs) Handles btnSearchWTax.Click
        PopulateWtaxSearch()

        ' Every handler here registers its script under the same "Popup" key, so one popup script
        ' block is emitted per request.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchWTax();", True)
    End Sub
    ''' <summary>
    ''' Binds gvWTaxList to at most 20 codes, ordered by name, that are linked in BpTax to the
    ''' customer in txtCustomerCode with bpType 'C'. Codes already present in InvoiceWTax for this
    ''' transNo and user are left out. Callers re-run it after adding or deleting lines to keep the
    ''' list in step.
    ''' </summary>
    Public Sub PopulateWtaxSearch()
        Dim objResult As New DataTable
        Dim MyDB As New BasePage
        Dim sqlStr As String = ""
        sqlStr = "select wtCode, " & _
                 "       wtName, " & _
                 "       rate From withHoldingtax i where wtcode in (select wtCode from BpTax where bpType = 'C' and code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "') " & _
                 "   and wtcode not in (select wtcode from InvoiceWTax where transNo = '" & MySqlHelper.EscapeString(Convert.ToString(Session("transno"))) & "' and addedByUser = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "') " & _
                 "   and (wtCode like @search or wtName like @search) " & _
                 "Order by wtName " & _
                 "Limit 20 "

        Dim cmd As New MySqlCommand(sqlStr, MyDB.GetConnection(Session("dbName")))
        ' The search text is wrapped in wildcards, so "VAT" becomes "%VAT%" and matches anywhere
        ' in the code or the name. Empty text becomes "%%", which matches every linked code.
        cmd.Parameters.AddWithValue("@search", "%" & Trim(txtSearchWTax.Text) & "%")
        Dim adp As New MySqlDataAdapter(cmd)
        adp.Fill(objResult)

        gvWTaxList.DataSource = objResult
        gvWTaxList.DataBind()
    End Sub
    Protected Sub OnRowWTDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs)

        Dim objResult As New DataTable
        Dim MyDB As New BasePage
        Dim sqlStr As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then

        End If
    End Sub
    ''' <summary>
    ''' Removes one withholding-tax line, then rebuilds the page state. PopulateWtaxSearch runs
    ''' after the delete so the removed code can be picked again in the search list.
    ''' </summary>
    Protected Sub DeleteWTRecord(sender As Object, e As EventArgs)
        Dim sqlStr As String = ""
        Dim MyDB As New BasePage

        ' The command argument is a ';'-separated string whose first element is taken as the
        ' AbsEntry key. Any further elements are ignored.
        Dim cmdArg As String() = TryCast(sender, LinkButton).CommandArgument.ToString().Split(";"c)
        Dim absEntry As String = cmdArg(0)

        sqlStr = "Delete From InvoiceWTax Where AbsEntry='" & MySqlHelper.EscapeString(Trim(absEntry)) & "' "
        MyDB.RunSQL(sqlStr, Session("dbName"))

        ' The steps run in order: delete first, then save the session, and only then re-populate
        ' the items, so the refresh reflects the removed line.
        SaveSession()

        PopulateItems(Nothing)

        PopulateWtaxSearch()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop(); ShowWithHoldingTaxPop();", True)
    End Sub
    ''' <summary>
    ''' Adds every ticked code from the search grid, then clears the search and rebinds it so the
    ''' codes just added drop out of the list.
    ''' </summary>
    Protected Sub btnSelectWTax_Click(sender As Object, e As EventArgs) Handles btnSelectWTax.Click
        For Each dr As Object In gvWTaxList.Rows
            Dim chkBx As CheckBox = TryCast(dr.Cells(0).FindControl("chkRow"), CheckBox)
            ' Bound GridView cells hold HTML-encoded text, so the cell is decoded to get the raw
            ' code, for example "&amp;" back to "&".
            Dim wtCode As String = HttpUtility.HtmlDecode(dr.Cells(1).Text)

            If chkBx.Checked = True Then
                AddWTax(wtCode)
            End If

        Next

        txtSearchWTax.Text = ""
        PopulateWtaxSearch()

        PopulateWithHoldingTax()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideSearchWTax(); ShowWithHoldingTaxPop();", True)
    End Sub
    ''' <summary>
    ''' Inserts one InvoiceWTax line for each withholding-tax row matching wtCode. A blank or
    ''' whitespace code does nothing.
    ''' </summary>
    Public Sub AddWTax(ByVal wtCode As String)
        Dim sqlStr As String = ""
        Dim dTable As DataTable
        Dim MyDB As New BasePage

        ' Non-numeric boxes are reset on screen to 0 for the liable amounts and 1 for the exchange
        ' rate. This keeps the Double conversions below from failing.
        If Not IsNumeric(txtWTaxLiableNet.Text) Then txtWTaxLiableNet.Text = 0
        If Not IsNumeric(txtWTaxLiableGross.Text) Then txtWTaxLiableGross.Text = 0
        If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = 1

        Dim taxNet As Double = txtWTaxLiableNet.Text
        Dim taxGross As Double = txtWTaxLiableGross.Text
        Dim exRate As Double = txtExchangeRate.Text

        If Not Trim(wtCode) = "" Then
            dTable = New DataTable

            sqlStr = "Select * From withHoldingtax where wtcode = '" & MySqlHelper.EscapeString(wtCode) & "' "
            dTable = MyDB.GetSQLQuery(sqlStr, Session("dbName"))


            For Each row As Object In dTable.Rows
                Dim TaxbleAmnt As Double = 0
                Dim WTAmnt As Double = 0
                Dim rate As Double = row("rate")
                ' A baseType of "N" takes the net liable amount, and any other value takes the
                ' gross. For example, a rate of 2 on a net of 10000 gives TaxbleAmnt 10000 and
                ' WTAmnt 200.
                If row("baseType") = "N" Then
                    TaxbleAmnt = taxNet
                    WTAmnt = TaxbleAmnt * (rate / 100)
                Else
                    TaxbleAmnt = taxGross
                    WTAmnt = TaxbleAmnt * (rate / 100)
                End If

                ' The SC columns repeat the base amounts, and the FC columns multiply them by the
                ' exchange rate. With a rate of 1.5, the example above stores TxblAmntFC 15000 and
                ' WTAmntFC 300. The applied amounts start at 0 and RoundType starts empty.
                sqlStr = "Insert Into InvoiceWTax (" & _
                                         "   WTCode, " & _
                                         "   Rate, " & _
                                         "   TaxbleAmnt, " & _
                                         "   TxblAmntSC, " & _
                                         "   TxblAmntFC, " & _
                                         "   WTAmnt, " & _
                                         "   WTAmntSC, " & _
                                         "   WTAmntFC, " & _
                                         "   ApplAmnt, " & _
                                         "   ApplAmntSC, " & _
                                         "   ApplAmntFC, " & _
                                         "   Category, " & _
                                         "   baseType, " & _
                                         "   Account, " & _
                                         "   RoundType, " & _
                                         "   transNo, " & _
                                         "   dtAdded, " & _
                                         "   addedByUser ) values ( " & _
                                         "   '" & MySqlHelper.EscapeString(wtCode) & "', " & _
                                         "   '" & rate & "', " & _
                                         "   '" & TaxbleAmnt & "', " & _
                                         "   '" & TaxbleAmnt & "', " & _
                                         "   '" & TaxbleAmnt * exRate & "', " & _
                                         "   '" & WTAmnt & "', " & _
                                         "   '" & WTAmnt & "', " & _
                                         "   '" & WTAmnt * exRate & "', " & _
                                         "   0, " & _
                                         "   0, " & _
                                         "   0, " & _
                                         "   '" & MySqlHelper.EscapeString(Convert.ToString(row("category"))) & "', " & _
                                         "   '" & MySqlHelper.EscapeString(Convert.ToString(row("baseType"))) & "', " & _
                                         "   '" & MySqlHelper.EscapeString(Convert.ToString(row("Account"))) & "', " & _
                                         "   '', " & _
                                         "   '" & MySqlHelper.EscapeString(Convert.ToString(Session("transno"))) & "', " & _
                                         "   now(), " & _
                                         "   '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " & _
                                         ") "
                MyDB.RunSQL(sqlStr, Session("dbName"))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Validates the edited tax amounts against the base amount, then writes each grid row back to
    ''' InvoiceWTax by AbsEntry.
    ''' </summary>
    Protected Sub btnApplyWTAdd_Click(sender As Object, e As EventArgs) Handles btnApplyWTAdd.Click
        Dim sqlStr As String = ""
        Dim MyDB As New BasePage
        Dim objResult As New DataTable
        Dim TaxAmountTotal As Double = 0
        Dim baseAmount As Double = 0

        lblWTMessage.Text = ""

        ' Non-numeric boxes are set to 0 on screen before summing. baseAmount is overwritten on
        ' each pass, so after the loop it holds the last row's base label.
        For Each gvRow As GridViewRow In gridWT.Rows
            Dim TaxAmount As TextBox = DirectCast(gvRow.FindControl("txtTaxAmount"), TextBox)
            Dim rate As TextBox = DirectCast(gvRow.FindControl("txtWtax"), TextBox)
            Dim absEntry As Label = DirectCast(gvRow.FindControl("lblAbsEntry"), Label)
            If Not IsNumeric(TaxAmount.Text) Then TaxAmount.Text = 0
            If Not IsNumeric(rate.Text) Then rate.Text = 0

            Dim baseamntLbl As Label = DirectCast(gvRow.FindControl("lblbaseAmount"), Label)
            baseAmount = baseamntLbl.Text

            TaxAmountTotal += CDbl(TaxAmount.Text)
        Next

        ' The check is an exact Double comparison: amounts of 600 and 400 against a base of 1000
        ' pass, while 600 and 399.99 fail. An empty grid gives 0 = 0 and passes with nothing to
        ' update. On failure the popup is reopened with the message shown and nothing is saved.
        If Not baseAmount = TaxAmountTotal Then
            lblWTMessage.Text = "Total Tax Amount is not equal to the Base Amount."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideWithHoldingTaxPop(); ShowWithHoldingTaxPop(); ", True)
            Exit Sub
        End If

        For Each gvRow As GridViewRow In gridWT.Rows
            Dim TaxAmount As TextBox = DirectCast(gvRow.FindControl("txtTaxAmount"), TextBox)
            Dim rate As TextBox = DirectCast(gvRow.FindControl("txtWtax"), TextBox)
            Dim absEntry As Label = DirectCast(gvRow.FindControl("lblAbsEntry"), Label)
            If Not IsNumeric(TaxAmount.Text) Then TaxAmount.Text = 0
            If Not IsNumeric(rate.Text) Then rate.Text = 0

            If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = 1

            ' The taxable columns take the row's tax amount, and the WT amount columns take the
            ' txtWtax box value. The FC columns multiply these by the exchange rate, which
            ' defaults to 1 when it is not numeric.
            sqlStr = "Update InvoiceWTax set " & _
                     "   TaxbleAmnt = '" & CDbl(TaxAmount.Text) & "', " & _
                     "   TxblAmntSC = '" & CDbl(TaxAmount.Text) & "', " & _
                     "   TxblAmntFC = '" & CDbl(TaxAmount.Text) * CDbl(txtExchangeRate.Text) & "', " & _
                     "   WTAmnt = '" & CDbl(rate.Text) & "', " & _
                     "   WTAmntSC = '" & CDbl(rate.Text) & "', " & _
                     "   WTAmntFC = '" & CDbl(rate.Text) * CDbl(txtExchangeRate.Text) & "' " & _
                     "Where  AbsEntry = '" & MySqlHelper.EscapeString(absEntry.Text) & "' "
            MyDB.RunSQL(sqlStr, Session("dbName"))
        Next

        PopulateItems(Nothing)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideWithHoldingTaxPop();", True)

    End Sub
    ''' <summary>
    ''' Switches the withholding-tax grid between editable and read-only. It toggles each row's
    ''' amount box, the first column and the apply button together.
    ''' </summary>
    Public Sub EnableDisableWTList(mEnable As Boolean)
        For Each gvRow As Object In gridWT.Rows
            Dim TaxAmount As TextBox = TryCast(gvRow.Cells(0).FindControl("txtTaxAmount"), TextBox)
            TaxAmount.Enabled = mEnable
        Next
        gridWT.Columns(0).Visible = mEnable
        btnApplyWTAdd.Visible = mEnable
    End Sub
    ''' <summary>
    ''' Runs at Init so the dynamic controls exist before ASP.NET loads view state and posted values
    ''' into them. If the session has no database name, nothing is built.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) = "" Then
            Exit Sub
        End If

        CreateHeaderUDF()

        CreateLineUDF()

    End Sub
    ''' <summary>
    ''' Builds one form-group div per active header field and adds it to pnlUDF. Control IDs are the
    ''' aliasID prefixed with lblU_, txtU_ or cboU_, so other code can find them by ID.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim objResult As New DataTable
        Dim sqlStr As String = ""

        objResult = CustomFields(g_TableName)
        ' With no active header fields, the main cell takes the full width and the UDF cell is
        ' hidden.
        If objResult.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each row As Object In objResult.Rows
            'START ADDING DYNAMIC CONTROLS
            Dim dCnt As New HtmlGenericControl("div")
            dCnt.ID = "myDiv" & row("aliasID")
            dCnt.Attributes.Add("class", "form-group")

            Dim dLabel As New Label
            dLabel.ID = "lblU_" & row("aliasID") & ""
            dLabel.Text = row("descr")
            dLabel.Attributes.Add("for", "txtU_" & row("aliasID"))

            dCnt.Controls.Add(dLabel)

            'VALIDATION TYPE 
            Select Case row("validationType")
                ' A validationType of "N" gives a free-entry text box, and "V" gives a drop-down
                ' of preset values. Any other value leaves only the label in the div.
                Case "N"
                    Dim dText As New TextBox
                    dText.ID = "txtU_" & row("aliasID") & ""
                    dText.CssClass = "form-control"
                    dText.Text = ""

                    'COLUMN DATA TYPE
                    Select Case row("datatype")
                        ' "A" gives a single-line box, "T" multi-line, and "N" a number input. "D"
                        ' gives a date input unless structuretype is "T", which gives a time
                        ' input.
                        Case "A"
                            dText.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            dText.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            dText.Attributes.Add("type", "number")
                        Case "D"
                            Select Case row("structuretype")
                                Case "D"
                                    dText.Attributes.Add("type", "date")
                                Case "T"
                                    dText.Attributes.Add("type", "time")
                                Case Else
                                    dText.Attributes.Add("type", "date")
                            End Select

                    End Select

                    dCnt.Controls.Add(dText)

                ' The drop-down is filled from UDF1 using the field's tableID and FieldID.
                Case "V"
                    Dim ddlUDF As New DropDownList
                    ddlUDF.ID = "cboU_" & row("aliasID")
                    PopulateDropDownUDF(ddlUDF, row("tableID"), row("FieldID"))
                    ddlUDF.CssClass = "form-control"
                    ddlUDF.SelectedIndex = 0
                    dCnt.Controls.Add(ddlUDF)

            End Select

            pnlUDF.Controls.Add(dCnt)

        Next

        'END DYNAMIC CONTROLS
    End Sub
    ''' <summary>
    ''' Appends one TemplateField column to gvList for each active line-level field, using descr as
    ''' the header text.
    ''' </summary>
    Public Sub CreateLineUDF()
        Dim objResult As New DataTable
        Dim MyDB As New BasePage
        Dim sqlStr As String = ""


        objResult = CustomFields(g_TableNameLine)

        If objResult.Rows.Count > 0 Then
            For Each row As Object In objResult.Rows
                Dim templateField As New TemplateField()
                templateField.HeaderText = row("descr")
                gvList.Columns.Add(templateField)
            Next

        End If
    End Sub
    ''' <summary>
    ''' Returns the OUDF definitions where isActive = 1 for the given tableID. An unknown table
    ''' returns an empty DataTable, which callers treat as having no fields.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim objResult As New DataTable
        Dim MyDB As New BasePage
        Dim sqlStr As String = ""

        sqlStr = "Select tableID, " & _
                 "       fieldID, " & _
                 "       aliasID, " & _
                 "       descr, " & _
                 "       datatype, " & _
                 "       structureType, " & _
                 "       typeSize, " & _
                 "       validationType, " & _
                 "       isActive, " & _
                 "       notNull from OUDF Where isActive = 1 " & _
                 "   and tableID = '" & MySqlHelper.EscapeString(Convert.ToString(tableID)) & "' "

        objResult = MyDB.GetSQLQuery(sqlStr, Session("dbName"))

        Return objResult
    End Function
    ''' <summary>
    ''' Fills the list with UDF1 values for the table and field in indexID order. descr is the
    ''' visible text and fldvalue is the submitted value.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim objResult As New DataTable
        Dim MyDB As New BasePage
        Dim sqlStr As String = ""

        sqlStr = "select fldvalue, " & _
                 "       descr from UDF1 where tableID='" & MySqlHelper.EscapeString(Convert.ToString(tableID)) & "' " & _
                 "   and fieldID = '" & MySqlHelper.EscapeString(Convert.ToString(fieldID)) & "' Order by indexID "

        objResult = MyDB.GetSQLQuery(sqlStr, Session("dbName"))

        ' Items are cleared first, so calling this again on the same list does not duplicate
        ' entries.
        cboUDF.Items.Clear()
        For Each row As Object In objResult.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next

    End Sub
End Class
