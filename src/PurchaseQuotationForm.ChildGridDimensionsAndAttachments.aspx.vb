Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient
Imports System.Data.DataTable
Imports System.Web.UI.HtmlControls
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.IO

Partial Class PurchaseQuotationForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Switches the page into edit mode by unlocking the line grid's inputs, swapping which button
    ''' is usable and opening the exchange rate. Show_Hide_ChildGrid reads btnApplyChanges.Enabled
    ''' to decide whether child price boxes are editable, so this state carries over to rows
    ''' expanded later.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub
    ''' <summary>
    ''' Toggles a line's raw-material panel. The image button's CommandArgument holds the next
    ''' action, "Show" or "Hide", and each click flips it along with the plus or minus icon.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The row's data key is the parent line's BOM id. When it is "0" no raw materials are
            ' queried, but the panel is still made visible.
            Dim pid As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvchild As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Dim dt As New DataTable()
            Dim objBase As New BasePage
            Dim sqlString As String = ""
            If pid <> "0" Then
                If Session("transNo") = "" Then
                    ' With no transaction number in session the quotation is still a draft, so its
                    ' lines are found by blank transno and lnstatus plus the current branch and
                    ' user. A saved quotation's lines are found by transno alone, as in the query
                    ' below.
                    sqlString = "select p.serNo, " & _
                                    "       p.itemcd, " & _
                                    "       p.itemnm, " & _
                                    "       p.qty, " & _
                                    "       p.qty as openQty, " & _
                                    "       ifnull(p.UoMCode,'') as UoMCode, " & _
                                    "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                    "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                    "       ifnull(p.bomID,'0') as bomID, " & _
                                    "       ifnull(p.bomClass,'') as bomClass, " & _
                                    "       p.discount, " & _
                                    "       p.inventoryUoM, " & _
                                    "       p.ItemsPerUnit, " & _
                                    "       p.taxCode, " & _
                                    "       p.taxAmount, " & _
                                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                    "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                                    "       p.lineCurrency, " & _
                                    "       p.currencyCode, " & _
                                    "       p.wrhse, " & _
                                    "       p.lineID From PurchaseQuotationl p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
                                    "       and p.lnstatus='' " & _
                                    "       and p.brcode='" & Session("brcode") & "'" & _
                                    "       and p.usercd='" & Session("usercd") & "' " & _
                                    "       and ifnull(p.bomID,'0') = '" & pid & "' " & _
                                    "       and ifnull(p.bomClass,'')='RM' " & _
                                    "Order by lineID "
                Else
                    ' Same columns as the draft query. lineTotal takes the local total when the
                    ' line currency is 'PHP' and the foreign total otherwise, and bomQty is the
                    ' item's quantity on that BOM, or 0 when the BOM has no such item.
                    sqlString = "select p.serNo, " & _
                                "       p.itemcd, " & _
                                "       p.itemnm, " & _
                                "       p.qty, " & _
                                "       p.qty as openQty, " & _
                                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                "       ifnull(p.bomID,'0') as bomID, " & _
                                "       ifnull(p.bomClass,'') as bomClass, " & _
                                "       p.discount, " & _
                                "       p.inventoryUoM, " & _
                                "       p.ItemsPerUnit, " & _
                                "       p.taxCode, " & _
                                "       p.taxAmount, " & _
                                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                                "       p.lineCurrency, " & _
                                "       p.currencyCode, " & _
                                "       p.wrhse, " & _
                                "       p.lineID From PurchaseQuotationl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Session("transNo") & "' " & _
                                "       and ifnull(p.bomID,'0') = '" & pid & "' " & _
                                "       and ifnull(p.bomClass,'')='RM' " & _
                                "Order by lineID "
                End If
                dt = objBase.GetSQLQuery(sqlString, Session("dbName"))
                ' The child grid's ToolTip is set to the parent BOM id, so the id stays with the
                ' grid that shows its raw materials.
                gvchild.ToolTip = pid
                gvchild.DataSource = dt
                gvchild.DataBind()


                ' lineTotal arrives from MySQL FORMAT as text with six decimals and thousands
                ' separators, such as "1,234.500000". Adding it to a Double relies on VB
                ' converting that text under the current culture.
                Dim g_LineTotal As Double = 0.0
                For Each dr As Object In dt.Rows
                    g_LineTotal += dr("lineTotal")
                Next
                If dt.Rows.Count > 0 Then
                    gvchild.FooterRow.Cells(5).Text = " Subtotal:"
                    gvchild.FooterRow.Cells(6).Text = FormatNumber(g_LineTotal, 6)
                    gvchild.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If
                'Start
                Dim gvChild2 As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                ' Each child row's unit price box follows btnApplyChanges.Enabled, so raw-material
                ' prices can only be edited while edit mode is on.
                For Each gvChildRow As GridViewRow In gvChild2.Rows   ' Loop by each Row
                    If gvChildRow.RowType = DataControlRowType.DataRow Then
                        Dim list_price As TextBox = CType(gvChildRow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        list_price.Enabled = btnApplyChanges.Enabled
                    End If
                Next
                'End
            End If
        Else
            ' Collapsing only hides the panel. The child grid is queried and bound again on the
            ' next expand.
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub
    ''' <summary>
    ''' Returns True only for a line whose trimmed class is "FG" and whose BOM id is above zero. For
    ''' example, ("FG ", 5) gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Sets every editable input in each line row, including the user-defined field controls, to
    ''' the given flag, then shows or hides column 13 with the same flag. AddItemLink is hidden
    ''' whatever the flag is.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each gvRow In gvList.Rows
            ' Each control found by these IDs is set directly below, so every gvList row template
            ' must contain all of them.
            Dim cmdUnitPrice As TextBox = TryCast(gvRow.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim cmdOrderedQty As TextBox = TryCast(gvRow.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim lblBomClass As Label = TryCast(gvRow.Cells(0).FindControl("lblBomClass"), Label)
            Dim lblBomID As Label = TryCast(gvRow.Cells(0).FindControl("lblBomID"), Label)
            Dim cboGvTaxCode As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim cboGvWarehouse As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim txtDiscount As TextBox = TryCast(gvRow.Cells(0).FindControl("txtDiscount"), TextBox)
            Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)
            cmdOrderedQty.Enabled = mEnable
            cboGvTaxCode.Enabled = mEnable
            cboGvWarehouse.Enabled = mEnable
            txtDiscount.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            cmdUnitPrice.Enabled = mEnable
            ' UDF
            Dim g_Table As DataTable = New DataTable
            ' The line table's custom field list is fetched again for each row. "N" fields are
            ' matched to text boxes named txtU_ plus aliasID, and "V" fields to dropdowns named
            ' cboU_ plus aliasID. Other types are left alone.
            g_Table = CustomFields(g_TableNameLine)
            For Each dr As Object In g_Table.Rows
                Select Case dr("validationType")
                    Case "N"
                        Dim txt As TextBox = gvRow.FindControl("txtU_" & dr("aliasID"))
                        txt.Enabled = mEnable
                    Case "V"
                        Dim cbo As DropDownList = gvRow.FindControl("cboU_" & dr("aliasID"))
                        cbo.Enabled = mEnable
                    Case Else
                End Select
            Next

        Next

        ' Column 13 is visible only in edit mode.
        gvList.Columns(13).Visible = mEnable
        AddItemLink.Visible = False
    End Sub
    ''' <summary>
    ''' Searches one dimension's cost centers by code prefix or by name substring. The target line
    ''' index from txtRow is echoed back as the iRow column, and the selection handler uses it to
    ''' find which gvList row to fill.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim objBase As New BasePage
        Dim sqlString As String = ""

        sqlString = "select prcCode as prcCode, " & _
                "       prcName, " & _
                "       dimcode, " & _
                "        '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " & _
                " From costcenter " & _
                " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " & _
                "   or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " & _
                "   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' " & _
                "Order by prcName "

        dt = objBase.GetSQLQuery(sqlString, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Client script reopens the search dialog after this postback rebinds the result grid.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub
    ''' <summary>
    ''' Writes the chosen cost center code from column 0 into one of five OCR code boxes on the line
    ''' given by the hidden iRow label. Dimcode 1 to 5 picks the box, and any other value changes
    ''' nothing. For example, dimcode 3 with iRow 2 sets txtOcrCode3 in gvList row 2.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim g_Value As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim g_dimcode As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim g_iRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        Dim currentRow As GridViewRow = gvList.Rows(g_iRow.Text)
        Dim txtOcrCode As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        Select Case g_dimcode.Text
            Case 1
                txtOcrCode.Text = g_Value
            Case 2
                txtOcrCode2.Text = g_Value
            Case 3
                txtOcrCode3.Text = g_Value
            Case 4
                txtOcrCode4.Text = g_Value
            Case 5
                txtOcrCode5.Text = g_Value
        End Select

        ' The result grid is emptied and hidden so the next search starts blank, and client script
        ' then closes the dialog.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    Protected Sub UploadFileAttachment_Click(sender As Object, e As EventArgs)
        FileUploadAttachment()
    End Sub
    ''' <summary>
    ''' Saves one uploaded file under Uploads/&lt;branch&gt;/PurchaseQoutationForm/&lt;transaction
    ''' number&gt;/ and records it in FileAttachment with the user and the current time.
    ''' </summary>
    Sub FileUploadAttachment()
        Dim transNo As String = txtTransNo.Text
        Dim brCode As String = Session("brcode")
        Dim userCode As String = Session("usercd")
        Dim g_RunSql As String = ""

        Dim objDB As New BasePage
        Dim dt As New DataTable
        Dim con As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        con = objDB.GetConnection(Session("dbName"))
        con.Open()
        trans = con.BeginTransaction(Data.IsolationLevel.ReadCommitted)
        With cmd
            .Connection = con
            .Transaction = trans
        End With
        Try
            If FileUploadAttatchement.HasFile Then
                ' A blocked file type is rejected before any path is built. The exception lands in
                ' the Catch and is shown as a "Not Saved!" popup.
                If BasePage.IsBlockedUpload(FileUploadAttatchement.FileName) Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If
                'Uploads / < company_brcode> /<module> /<transaction_num> /<file_name>

                Dim folderPath As String = Server.MapPath("~/Uploads/" & brCode & "/PurchaseQoutationForm/" & transNo & "/")
                Dim serverPath As String = folderPath
                Dim moduleFolder As String = Server.MapPath("~/Uploads/" & brCode & "/PurchaseQoutationForm/")
                ' The full target path must resolve inside the module folder. For example, a
                ' transaction number of "../x" resolves to Uploads/<branch>/x/, which is outside
                ' PurchaseQoutationForm, so the upload is refused.
                If Not IsInsideFolder(moduleFolder, serverPath & System.IO.Path.GetFileName(FileUploadAttatchement.FileName)) Then
                    Throw New IOException("Invalid transaction number.")
                End If
                ' The folder is created on first upload for a transaction. CreateDirectory also
                ' creates any missing parent folders.
                If Not Directory.Exists(serverPath) Then
                    Directory.CreateDirectory(serverPath)
                End If
                ' Only the last segment of the client-supplied name is kept, so a name that
                ' carries a client path is saved by its bare file name.
                FileUploadAttatchement.SaveAs(serverPath & System.IO.Path.GetFileName(FileUploadAttatchement.FileName))

                Dim FileName As String = System.IO.Path.GetFileName(FileUploadAttatchement.FileName)
                ' The stored path is relative and uses forward slashes. populateFileUpload
                ' prefixes it with "../" to build links.
                Dim FilePath As String = "Uploads/" & brCode & "/PurchaseQoutationForm/" & transNo & "/" & FileName & ""

                g_RunSql = "Insert Into FileAttachment(parentModule, transNo, addedbyUser, dtAdded, file, FilePath)" & _
                           "Values( 'PurchaseQoutationForm', '" & MySqlHelper.EscapeString(transNo) & "', '" & userCode & "', now(), '" & MySqlHelper.EscapeString(FileName) & "', '" & MySqlHelper.EscapeString(FilePath) & "')"

                objDB.RunSQL(g_RunSql, Session("dbName"))

                da.Dispose()
                cmd.Dispose()
                con.Close()
                ' The success popup is shown only after the insert returns. When no file was
                ' chosen, no popup appears at all.
                ShowPopupMessage("File Successfully Saved!", "Saved!")

            End If
        Catch ex As Exception
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        Finally
            ' Runs whether the upload succeeded, failed or had no file: the transaction is
            ' disposed and the connection closed.
            trans.Dispose()
            con.Close()
        End Try

        ' This runs on every path through the method, so the upload dialog always closes.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideclickUpload();", True)
    End Sub

    Private Function IsInsideFolder(ByVal basePath As String, ByVal targetPath As String) As Boolean
        ' GetFullPath resolves "." and ".." segments, and exactly one trailing separator is added
        ' to the root, so a sibling folder such as "Forms2" does not match a root "Forms". The
        ' comparison ignores case. For example, root C:\U\M with target C:\U\M\T\a.pdf gives True,
        ' while C:\U\M2\a.pdf gives False.
        Dim root As String = Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim target As String = Path.GetFullPath(targetPath)
        Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Lists the attachments stored for the transaction number currently in txtTransNo. The "../"
    ''' prefix makes each link resolve one folder up from the page's own location.
    ''' </summary>
    Sub populateFileUpload()
        Dim g_Table As New DataTable
        Dim objBase As New BasePage
        Dim sqlString As String = ""

        Dim transNo As String

        transNo = txtTransNo.Text

        sqlString = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'PurchaseQoutationForm' " & _
                    " AND transNo = '" & MySqlHelper.EscapeString(transNo) & "'"

        g_Table = objBase.GetSQLQuery(sqlString, Session("dbName"))

        gvlistFileAttachmentPOForm.DataSource = g_Table
        gvlistFileAttachmentPOForm.DataBind()

    End Sub
    ''' <summary>
    ''' The attachment list is bound first, and client script then opens the upload dialog showing
    ''' it.
    ''' </summary>
    Protected Sub uploadModal_Click(sender As Object, e As EventArgs)
        populateFileUpload()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "clickUpload();", True)

    End Sub
    ''' <summary>
    ''' Creating the UDF controls during the panel's Init means they exist before view state and
    ''' posted values are applied, so they keep their input across postbacks. With no database name
    ''' in session, nothing is built.
    ''' </summary>
    Public Sub pnlUDF_Init(ByVal sender As Object, ByVal e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) = "" Then
            Exit Sub
        End If
        CreateHeaderUDF()
        CreateLineUDF()
    End Sub
    ''' <summary>
    ''' When the header table has no custom fields, the UDF cell is hidden and the main cell is
    ''' widened to 100%. Otherwise each field gets a form-group div holding a label and an input.
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim dtUDF As New DataTable
        Dim g_ParentName As String = ""
        dtUDF = CustomFields(g_TableName)
        If dtUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Return
        End If
        For Each dr As Object In dtUDF.Rows
            Dim o_div As HtmlGenericControl = New HtmlGenericControl("div")
            o_div.ID = "myDiv" & dr("aliasID")
            o_div.Attributes.Add("class", "form-group")
            Dim o_lbl As Label = New Label
            o_lbl.ID = "lblU_" & dr("aliasID") & ""
            o_lbl.Text = dr("descr")
            ' The label's "for" always targets the txtU_ ID, even when the field becomes a
            ' dropdown.
            o_lbl.Attributes.Add("for", "txtU_" & dr("aliasID"))
            o_div.Controls.Add(o_lbl)
            ' Validation type "N" yields a text box and "V" a dropdown filled from the field's
            ' tableID and FieldID. Any other type yields only the label.
            Select Case dr("validationType")
                Case "N"
                    Dim tb As TextBox = New TextBox
                    tb.ID = "txtU_" & dr("aliasID") & ""
                    tb.CssClass = "form-control"
                    tb.Text = ""
                    ' datatype chooses the input kind: A for single line, T for multi-line, N for
                    ' a number input, and D for a date or time input chosen by structuretype, with
                    ' date as the fallback. An unknown datatype leaves a plain single-line box.
                    Select Case dr("datatype")
                        Case "A"
                            tb.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            tb.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            tb.Attributes.Add("type", "number")
                        Case "D"
                            Select Case dr("structuretype")
                                Case "D"
                                    tb.Attributes.Add("type", "date")
                                Case "T"
                                    tb.Attributes.Add("type", "time")
                                Case Else
                                    tb.Attributes.Add("type", "date")
                            End Select
                    End Select
                    o_div.Controls.Add(tb)
                Case "V"
                    Dim cbo As DropDownList = New DropDownList()
                    cbo.ID = "cboU_" & dr("aliasID")
                    Call PopulateDropDownUDF(cbo, dr("tableID"), dr("FieldID"))
                    cbo.CssClass = "form-control"
                    cbo.SelectedIndex = 0
                    o_div.Controls.Add(cbo)
                Case Else
            End Select
            ' Divs are added to pnlUDF in the order CustomFields returns its rows.
            pnlUDF.Controls.Add(o_div)
        Next

    End Sub

End Class
