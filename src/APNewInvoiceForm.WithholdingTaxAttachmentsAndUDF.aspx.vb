Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports AjaxControlToolkit
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Web
Imports System.Web.HttpCookie
Imports Newtonsoft.Json

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Binds the search grid on the server first, so the popup that the registered client script
    ''' opens already shows the filtered list.
    ''' </summary>
    Protected Sub btnSearchWTax_Click(sender As Object, e As EventArgs) Handles btnSearchWTax.Click
        PopulateWtaxSearch()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchWTax();", True)
    End Sub

    ''' <summary>
    ''' Lists the withholding tax codes linked to the vendor in BpTax under bpType 'S'. It leaves
    ''' out codes that the current session user has already added to this transaction. The rest are
    ''' filtered on code or name, ordered by name and capped at 20 rows. The delete and select
    ''' handlers call it again so that removed codes reappear and added codes drop out.
    ''' </summary>
    Public Sub PopulateWtaxSearch()
        Dim oDt As New DataTable
        Dim basePage As New BasePage
        Dim sqlcode As String = ""

        ' The search text is wrapped in % on both sides for LIKE, so "VAT" becomes "%VAT%". An
        ' empty box matches every code that passes the vendor and exclusion filters.
        sqlcode = "select wtCode, " & _
                  "       wtName, " & _
                  "       rate From withHoldingtax i where wtcode in (select wtCode from BpTax where bpType = 'S' and code = '" & MySqlHelper.EscapeString(Trim(txtVendorCode.Text)) & "') " & _
                  "   and wtcode not in (select wtcode from apInvoiceWTax where transNo = '" & Session("transno") & "' and addedByUser = '" & Session("usercd") & "') " & _
                  "   and (wtCode like @search or wtName like @search) " & _
                  "Order by wtName " & _
                  "Limit 20 "

        Dim cmd As New MySqlCommand(sqlcode, basePage.GetConnection(Session("dbName")))
        cmd.Parameters.AddWithValue("@search", "%" & Trim(txtSearchWTax.Text) & "%")
        Dim adp As New MySqlDataAdapter(cmd)
        adp.Fill(oDt)

        gvWTaxList.DataSource = oDt
        gvWTaxList.DataBind()
    End Sub

    Protected Sub OnRowWTDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim oDt As New DataTable
        Dim basePage As New BasePage
        Dim sqlcode As String = ""

        If (e.Row.RowType = DataControlRowType.DataRow) Then
        End If

    End Sub

    ''' <summary>
    ''' The CommandArgument is split on ';' and only the first part is used, as the AbsEntry key.
    ''' For "15;WT01", that deletes row 15. TryCast yields Nothing when the sender is not a
    ''' LinkButton, and the next line would then throw.
    ''' </summary>
    Protected Sub DeleteWTRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim sqlcode As String = ""
        Dim basepage As New BasePage

        Dim imgBtn As LinkButton = TryCast(sender, LinkButton)

        Dim arr As String() = imgBtn.CommandArgument.ToString().Split(";")
        Dim abs As String = arr(0)

        sqlcode = "Delete From apInvoiceWTax Where AbsEntry='" & MySqlHelper.EscapeString(Trim(abs)) & "' "

        basepage.RunSQL(sqlcode, Session("dbName"))

        SaveSession()

        ' The item grid is rebuilt after the delete, and the search list is refreshed so the
        ' removed code can be picked again.
        PopulateItems(Nothing)

        PopulateWtaxSearch()

        ' After the postback, the down payment popup is closed and the withholding tax popup is
        ' reopened so the user stays in the same dialog.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop(); " & "ShowWithHoldingTaxPop();", True)
    End Sub

    ''' <summary>
    ''' Reads each row's checkbox from cell 0 and the code from cell 1. Each checked code is
    ''' inserted through AddWTax, and then both grids are refreshed. Because the row is typed As
    ''' Object, these member calls are late bound.
    ''' </summary>
    Protected Sub btnSelectWTax_Click(sender As Object, e As EventArgs) Handles btnSelectWTax.Click
        For Each row As Object In gvWTaxList.Rows
            Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ' Bound cell text is HTML-encoded, so decoding turns "&amp;" back into "&" before the
            ' code is used in the lookup.
            Dim wtCode As String = System.Web.HttpUtility.HtmlDecode(row.Cells(1).Text)

            ' If the row has no "chkRow" control, TryCast gives Nothing and reading Checked
            ' throws.
            If chkRow.Checked Then
                AddWTax(wtCode)
            End If
        Next

        ' The search box is cleared first, so the repopulated list is the unfiltered first 20, now
        ' without the codes just added.
        txtSearchWTax.Text = ""
        PopulateWtaxSearch()
        PopulateWithHoldingTax()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideSearchWTax(); " & "ShowWithHoldingTaxPop();", True)
    End Sub

    ''' <summary>
    ''' Inserts one apInvoiceWTax line for each withHoldingtax row matching the code, so an unknown
    ''' code inserts nothing. baseType "N" takes the net liable amount, and any other value takes
    ''' the gross one. The withholding amount is base × rate / 100. For example, gross 10,000 at
    ''' rate 2 gives 200. With an exchange rate of 50, the SC columns get 500,000 and 10,000.
    ''' Applied amounts start at 0 and RoundType starts empty.
    ''' </summary>
    Public Sub AddWTax(wtCode As String)
        Dim sqlcode As String = ""
        Dim basepage As New BasePage

        ' Non-numeric inputs are written back into the text boxes: 0 for the liable amounts and 1
        ' for the exchange rate. The user therefore sees the defaults that were used.
        If IsNumeric(txtWTaxLiableNet.Text) = False Then : txtWTaxLiableNet.Text = 0 : End If
        If IsNumeric(txtWTaxLiableGross.Text) = False Then : txtWTaxLiableGross.Text = 0 : End If
        If IsNumeric(txtExchangeRate.Text) = False Then : txtExchangeRate.Text = 1 : End If

        Dim wTaxLiableNet As Double = CDbl(txtWTaxLiableNet.Text)
        Dim wTaxLiableGross As Double = CDbl(txtWTaxLiableGross.Text)
        Dim exchangeRate As Double = CDbl(txtExchangeRate.Text)

        ' A blank code skips the lookup and insert entirely.
        If Trim(wtCode) <> "" Then
            Dim oDt As New DataTable
            sqlcode = "Select * From withHoldingtax where wtcode = '" & MySqlHelper.EscapeString(wtCode) & "' "

            oDt = basepage.GetSQLQuery(sqlcode, Session("dbName"))

            For Each row As Object In oDt.Rows
                Dim base As Double = 0
                Dim wtAmnt As Double = 0
                Dim rate As Double = row("rate")

                If row("baseType") = "N" Then
                    base = wTaxLiableNet
                    wtAmnt = base * (rate / 100)
                Else
                    base = wTaxLiableGross
                    wtAmnt = base * (rate / 100)
                End If

                ' The FC columns get the unconverted figures and the SC columns get them
                ' multiplied by the exchange rate. Numbers are concatenated as text, so their
                ' format follows the server's culture.
                sqlcode = "Insert Into apInvoiceWTax (" & _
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
                          "   addedByUser " & _
                          ") values ( " & _
                          "   '" & MySqlHelper.EscapeString(wtCode) & "', " & _
                          "   '" & rate & "', " & _
                          "   '" & base & "', " & _
                          "   '" & base * exchangeRate & "', " & _
                          "   '" & base & "', " & _
                          "   '" & wtAmnt & "', " & _
                          "   '" & wtAmnt * exchangeRate & "', " & _
                          "   '" & wtAmnt & "', " & _
                          "   0, " & _
                          "   0, " & _
                          "   0, " & _
                          "   '" & row("category") & "', " & _
                          "   '" & row("baseType") & "', " & _
                          "   '" & row("Account") & "', " & _
                          "   '', " & _
                          "   '" & Session("transno") & "', " & _
                          "   now(), " & _
                          "   '" & Session("usercd") & "' " & _
                          ") "

                basepage.RunSQL(sqlcode, Session("dbName"))

            Next

        End If
    End Sub

    ''' <summary>
    ''' Runs two passes over gridWT: a check pass, then an update pass that runs only if the check
    ''' passes. In the first loop, withHoldingBaseWTAmnt is overwritten on each row, so it ends up
    ''' holding the last row's base label. Meanwhile withHoldingBase sums every row's entered tax
    ''' amount. For example, rows of 6,000 and 4,000 against a base of 10,000 pass. An empty grid
    ''' gives 0 = 0, so it also passes, with no updates made.
    ''' </summary>
    Protected Sub btnApplyWTAdd_Click(sender As Object, e As EventArgs) Handles btnApplyWTAdd.Click
        Dim sqlcode As String = ""
        Dim basepage As New BasePage

        Dim oDt As New DataTable

        Dim withHoldingBase As Decimal = 0
        Dim withHoldingBaseWTAmnt As Decimal = 0
        lblWTMessage.Text = ""

        For Each gridRow As GridViewRow In gridWT.Rows

            Dim txtTaxAmount As TextBox = CType(gridRow.FindControl("txtTaxAmount"), TextBox)
            Dim txtWTax As TextBox = CType(gridRow.FindControl("txtWtax"), TextBox)
            Dim absEntry As Label = CType(gridRow.FindControl("lblAbsEntry"), Label)

            ' Non-numeric entries are reset to 0 before summing so CDec does not throw. The base
            ' label is converted without any check.
            If IsNumeric(txtTaxAmount.Text) = False Then : txtTaxAmount.Text = 0 : End If
            If IsNumeric(txtWTax.Text) = False Then : txtWTax.Text = 0 : End If

            Dim baseAmount As Label = CType(gridRow.FindControl("lblbaseAmount"), Label)
            withHoldingBaseWTAmnt = CDec(baseAmount.Text)

            withHoldingBase = withHoldingBase + CDec(txtTaxAmount.Text)
        Next

        If withHoldingBaseWTAmnt <> withHoldingBase Then
            lblWTMessage.Text = "Total Tax Amount is not equal to the Base Amount."
            ' On a mismatch, nothing is saved, and the popup is hidden and shown again so it
            ' displays the message.
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup",
                                                                  "HideWithHoldingTaxPop(); " &
                                                                  "ShowWithHoldingTaxPop(); ",
                                                                  True)
        Else
            ' Each row is updated by the AbsEntry held in its label. TaxbleAmnt and WTAmnt keep
            ' the entered values, and the SC columns multiply them by the exchange rate. For
            ' example, 6,000 at rate 50 stores TxblAmntSC 300,000.
            For Each gridRow As GridViewRow In gridWT.Rows

                Dim txtTaxAmount As TextBox = CType(gridRow.FindControl("txtTaxAmount"), TextBox)
                Dim txtWTax As TextBox = CType(gridRow.FindControl("txtWtax"), TextBox)
                Dim absEntry As Label = CType(gridRow.FindControl("lblAbsEntry"), Label)

                If IsNumeric(txtTaxAmount.Text) = False Then : txtTaxAmount.Text = 0 : End If
                If IsNumeric(txtWTax.Text) = False Then : txtWTax.Text = 0 : End If

                If IsNumeric(txtExchangeRate.Text) = False Then : txtExchangeRate.Text = 1 : End If

                sqlcode = "Update apInvoiceWTax set " & _
                          "   TaxbleAmnt = '" & CDbl(txtTaxAmount.Text) & "', " & _
                          "   TxblAmntSC = '" & CDbl(txtTaxAmount.Text) * CDbl(txtExchangeRate.Text) & "', " & _
                          "   TxblAmntFC = '" & CDbl(txtTaxAmount.Text) & "', " & _
                          "   WTAmnt = '" & CDbl(txtWTax.Text) & "', " & _
                          "   WTAmntSC = '" & CDbl(txtWTax.Text) * CDbl(txtExchangeRate.Text) & "', " & _
                          "   WTAmntFC = '" & CDbl(txtWTax.Text) & "' " & _
                          "Where  AbsEntry = '" & absEntry.Text & "' "

                basepage.RunSQL(sqlcode, Session("dbName"))

            Next

            ' The items are repopulated after all rows are saved, and only then is the popup
            ' closed.
            PopulateItems(Nothing)
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup",
                                                                  "HideWithHoldingTaxPop();",
                                                                  True)

        End If
    End Sub

    Protected Sub UploadFileAttachment_Click(sender As Object, e As EventArgs)
        FileUploadAttachment()
    End Sub

    ''' <summary>
    ''' Saves the posted file under ~/Uploads/&lt;branch&gt;/APNewInvoice/&lt;transNo&gt;/ and
    ''' records it in FileAttachment for the module APNewInvoice. The folder segment is the session
    ''' branch code, and the insert goes to the session database. A blocked file type or ".." in the
    ''' transaction number throws. The catch turns that into a "Not Saved!" message instead of an
    ''' error page. When no file was chosen, nothing is saved and no message is shown.
    ''' </summary>
    Sub FileUploadAttachment()
        Dim transNo As String = txtTransNo.Text
        Dim dbName As String = Session("brcode")
        Dim usercd As String = Session("usercd")

        Dim sqlcode As String = ""
        Dim basepage As New BasePage
        Dim oDt As New DataTable

        Dim con As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim adapter As New MySqlDataAdapter
        Dim ds As New DataSet

        ' This connection and transaction belong to cmd, while the FileAttachment insert below
        ' runs through RunSQL.
        con = basepage.GetConnection(Session("dbName"))
        con.Open()

        trans = con.BeginTransaction(IsolationLevel.ReadCommitted)

        With cmd
            .Connection = con
            .Transaction = trans
        End With

        Try
            If FileUploadAttatchement.HasFile Then
                If BasePage.IsBlockedUpload(FileUploadAttatchement.FileName) Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If

                'Save to Folder in DBFiles and Get Directory....
                If transNo.Contains("..") Then
                    Throw New ArgumentException("Invalid transaction number.")
                End If
                ' MapPath turns the app-relative path into a physical folder. For branch B01 and
                ' transaction T100, that folder is ~/Uploads/B01/APNewInvoice/T100/.
                Dim sFileDir As String = Server.MapPath("~/Uploads/" & dbName & "/APNewInvoice/" & transNo & "/")
                Dim sFilepath As String = sFileDir

                ' CreateDirectory also creates any missing parent folders, so the first upload for
                ' a branch builds the whole chain.
                If Not System.IO.Directory.Exists(sFilepath) Then 'Create Directory if not exist
                    Directory.CreateDirectory(sFilepath)
                End If
                'Save File to Directory
                FileUploadAttatchement.SaveAs(sFilepath & System.IO.Path.GetFileName(FileUploadAttatchement.FileName))

                ' GetFileName drops any client-side directory part, and this bare name is what the
                ' record stores. Uploading a file with the same name again writes over the same
                ' disk path.
                Dim fileName As String = System.IO.Path.GetFileName(FileUploadAttatchement.FileName)
                Dim filePath As String

                ' The stored path has no leading "~" or "/". populateFileUpload prefixes "../" to
                ' it when building links.
                filePath = "Uploads/" & dbName & "/APNewInvoice/" & transNo & "/" & fileName & ""

                'To insert in FileAttachment table
                sqlcode = "Insert Into FileAttachment(parentModule, transNo, addedbyUser, dtAdded, file, FilePath)" & _
                    "Values( 'APNewInvoice', '" & MySqlHelper.EscapeString(transNo) & "', '" & usercd & "', now(), '" & MySqlHelper.EscapeString(fileName) & "', '" & MySqlHelper.EscapeString(filePath) & "')"
                basepage.RunSQL(sqlcode, Session("dbName"))

                ' On success, the connection is closed here and again in Finally; closing an
                ' already closed connection does nothing further.
                adapter.Dispose()
                cmd.Dispose()
                con.Close()
                ShowPopupMessage("File Successfully Saved!", "Saved!")
            End If
        Catch ex As Exception
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        Finally
            ' Runs on every path, including when no file was chosen or an exception was caught.
            trans.Dispose()
            con.Close()
        End Try
        ' Registered after the Try block, so the upload popup is hidden whether the save
        ' succeeded, failed or was skipped.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideclickUpload();", True)
    End Sub

    ''' <summary>
    ''' Lists attachments for the transaction number in txtTransNo, the same value used when
    ''' uploading. Concat turns "Uploads/B01/APNewInvoice/T100/a.pdf" into
    ''' "../Uploads/B01/APNewInvoice/T100/a.pdf" for links relative to the page.
    ''' </summary>
    Sub populateFileUpload()
        Dim oDt As New DataTable
        Dim basePage As New BasePage
        Dim strSql As String = ""
        Dim transNo As String = txtTransNo.Text

        strSql = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'APNewInvoice'  AND transNo = '" & MySqlHelper.EscapeString(transNo) & "'"

        oDt = basePage.GetSQLQuery(strSql, Session("dbName"))

        gvlistFileAttachment.DataSource = oDt
        gvlistFileAttachment.DataBind()
    End Sub

    ''' <summary>
    ''' The attachment list is bound before the client script opens the modal, so it opens already
    ''' filled.
    ''' </summary>
    Protected Sub uploadModal_Click(sender As Object, e As EventArgs)
        populateFileUpload()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "clickUpload();", True)
    End Sub

    ''' <summary>
    ''' Custom field controls are built during Init on every request, so they exist before view
    ''' state and posted values are loaded. If they were added later, values typed into them would
    ''' be lost on postback. Nothing is built when the session has no database name.
    ''' </summary>
    Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub

    ''' <summary>
    ''' Builds one form-group div per active header custom field, each holding a label and an input.
    ''' Input IDs are "txtU_" or "cboU_" plus aliasID, and other code looks the inputs up by these
    ''' IDs. When there are no fields, the UDF cell is hidden and the main cell is widened to full
    ''' width.
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim oDtUDF As New DataTable
        Dim dbName As String = ""

        oDtUDF = CustomFields(g_TableName)

        If oDtUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"

        Else

            For Each row In oDtUDF.Rows
                Dim myDiv As HtmlGenericControl = New HtmlGenericControl("div")
                myDiv.ID = "myDiv" & row("aliasID")
                myDiv.Attributes.Add("class", "form-group")

                Dim lblU As Label = New Label()
                lblU.ID = "lblU_" & row("aliasID") & ""
                lblU.Text = row("descr")
                lblU.Attributes.Add("for", "txtU_" & row("aliasID"))

                myDiv.Controls.Add(lblU)

                ' https://www.w3schools.com/tags/att_input_type.asp
                Select Case row("validationType")
                    ' validationType "N" gives a text box, shaped by datatype: A is single line, T
                    ' is multiline, and N is a number input. D is a date or time input by
                    ' structuretype, with anything but T falling back to date. Other datatypes
                    ' keep a plain single-line box.
                    Case "N"
                        Dim txtU As TextBox = New TextBox()
                        txtU.ID = "txtU_" & row("aliasID") & ""
                        txtU.CssClass = "form-control"
                        txtU.Text = ""
                        Select Case row("datatype")
                            Case "A"
                                txtU.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtU.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtU.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        txtU.Attributes.Add("type", "date")
                                    Case "T"
                                        txtU.Attributes.Add("type", "time")
                                    Case Else
                                        txtU.Attributes.Add("type", "date")
                                End Select
                        End Select
                        myDiv.Controls.Add(txtU)
                    ' "V" gives a drop-down filled from UDF1. Any other validationType leaves the
                    ' div holding only its label.
                    Case "V"
                        Dim cboU As DropDownList = New DropDownList()
                        cboU.ID = "cboU_" & row("aliasID")
                        PopulateDropDownUDF(cboU, row("tableID"), row("FieldID"))
                        cboU.CssClass = "form-control"
                        cboU.SelectedIndex = 0
                        myDiv.Controls.Add(cboU)
                End Select

                pnlUDF.Controls.Add(myDiv)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Appends one TemplateField per active line custom field to gvList, after its declared
    ''' columns, with descr as the header. No template content is assigned here.
    ''' </summary>
    Sub CreateLineUDF()
        Dim oDtUDF As New DataTable
        Dim basePage As New BasePage
        Dim strSql As String = ""

        Dim tfDesc As TemplateField

        oDtUDF = CustomFields(g_TableNameLine)

        If oDtUDF.Rows.Count > 0 Then
            For Each row In oDtUDF.Rows
                tfDesc = New TemplateField
                tfDesc.HeaderText = row("descr")
                gvList.Columns.Add(tfDesc)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the active OUDF definitions for one tableID. CreateHeaderUDF and CreateLineUDF pass
    ''' the header and line table names respectively. Callers treat a result with zero rows as
    ''' having no custom fields.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable

        Dim oDt As New DataTable
        Dim basePage As New BasePage
        Dim strSql As String = ""

        strSql = "Select tableID, " & _
                 "       fieldID, " & _
                 "       aliasID, " & _
                 "       descr, " & _
                 "       datatype, " & _
                 "       structureType, " & _
                 "       typeSize, " & _
                 "       validationType, " & _
                 "       isActive, " & _
                 "       notNull from OUDF Where isActive = 1 " & _
                 "   and tableID = '" & tableID & "' "

        oDt = basePage.GetSQLQuery(strSql, Session("dbName"))

        Return oDt

    End Function
    ''' <summary>
    ''' Clears the list first so repeated calls do not duplicate options. Items are added in indexID
    ''' order, showing descr and posting fldvalue.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim oDt As New DataTable
        Dim basePage As New BasePage
        Dim strSql As String = ""

        strSql = "select fldvalue, " & _
                 "       descr from UDF1 where tableID='" & tableID & "' " & _
                 "   and fieldID = '" & fieldID & "' Order by indexID "

        oDt = basePage.GetSQLQuery(strSql, Session("dbName"))

        cboUDF.Items.Clear()

        For Each row In oDt.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next
    End Sub

End Class
