Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.IO

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Toggles a row's raw-material panel. The image button's CommandArgument holds the state:
    ''' "Show" expands the panel and loads the child grid, and any other value collapses it. Each
    ''' expand queries the database again, so the child rows match the current apinvoicel contents.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        ' The button's NamingContainer is the gvList row that holds it, which is how the row index
        ' and the nested panel and grid are reached.
        Dim row As GridViewRow = TryCast((TryCast(sender, ImageButton)).NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            Dim bomID As String
            ' The row's data key is the BOM ID that links raw-material lines to their
            ' finished-good parent line.
            bomID = gvList.DataKeys(row.RowIndex).Value.ToString
            Dim gvRawmaterials As GridView
            gvRawmaterials = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Dim oDt As New DataTable
            Dim sqlStr As String
            Dim oBase As New BasePage
            Dim nLineTotal As Double

            sqlStr = ""

            ' A BOM ID of "0" means the line has no BOM, so the panel opens but nothing is queried
            ' or bound.
            If bomID = "0" Then
            Else

                ' An empty Session("transNo") means an unsaved invoice. Its lines are the drafts
                ' with empty transno and lnstatus that belong to the current branch and user.
                If Session("transNo") = "" Then
                    sqlStr = "select p.serNo," +
                            "        p.itemcd," +
                            "        p.itemnm," +
                            "        p.qty," +
                            "        p.qty as openQty," +
                            "        ifnull(p.UoMCode,'') as UoMCode," +
                            "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," +
                            "        format(ifnull(p.unitPrice,0),6) as uprice," +
                            "        ifnull(p.bomID,'0') as bomID," +
                            "        ifnull(p.bomClass,'') as bomClass," +
                            "        p.discount," +
                            "        p.inventoryUoM," +
                            "        p.ItemsPerUnit," +
                            "        p.taxCode," +
                            "        p.taxAmount," +
                            "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " +
                            " else p.lineTotalForeign end),0)),6) as lineTotal," +
                            "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," +
                            "        p.lineCurrency," +
                            "        p.currencyCode," +
                            "        p.wrhse,        p.ID" +
                             " From apinvoicel p" +
                            " Left Join Item I on p.itemcd = I.itmcode" +
                            " where p.transno=''" +
                            "        and p.lnstatus=''" +
                            "        and p.brcode='" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" +
                            "       and p.usercd='" & MySqlHelper.EscapeString(Session("usercd") & "") & "' " +
                            "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(bomID) & "' " +
                            "       and ifnull(p.bomClass,'')='RM' " +
                            "Order by id "
                Else
                    ' A saved invoice selects its lines by transaction number alone, without the
                    ' branch and user filters. Both queries keep only 'RM' lines under this BOM,
                    ' ordered by id. lineTotal is lineTotalLocal when lineCurrency is 'PHP' and
                    ' lineTotalForeign otherwise, formatted to six decimals.
                    sqlStr = "select p.serNo," +
                             "        p.itemcd," +
                             "        p.itemnm," +
                             "        p.qty," +
                             "        p.qty as openQty," +
                             "        ifnull(p.UoMCode,'') as UoMCode," +
                             "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," +
                             "        format(ifnull(p.unitPrice,0),6) as uprice," +
                             "        ifnull(p.bomID,'0') as bomID," +
                             "        ifnull(p.bomClass,'') as bomClass," +
                             "        p.discount," +
                             "        p.inventoryUoM," +
                             "        p.ItemsPerUnit," +
                             "        p.taxCode," +
                             "        p.taxAmount," +
                             "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " +
                             " else p.lineTotalForeign end),0)),6) as lineTotal," +
                             "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," +
                             "        p.lineCurrency," +
                             "        p.currencyCode," +
                             "        p.wrhse,        p.id" +
                             " From apinvoicel p" +
                             " Left Join Item I on p.itemcd = I.itmcode" +
                             " where p.transno='" & MySqlHelper.EscapeString(Session("transNo") & "") & "' " +
                             "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(bomID) & "' " +
                             "       and ifnull(p.bomClass,'')='RM' " +
                             "Order by id "
                End If


                oDt = oBase.GetSQLQuery(sqlStr, Session("dbName"))

                ' The BOM ID is kept on the child grid's ToolTip, so any code holding the grid can
                ' read which BOM it shows.
                gvRawmaterials.ToolTip = bomID
                gvRawmaterials.DataSource = oDt
                gvRawmaterials.DataBind()

                ' Visual Basic converts each formatted lineTotal to Double as it adds. For
                ' example, lines of 10.500000 and 4.250000 give 14.75, which the footer shows as
                ' 14.750000.
                For Each oRow As Object In oDt.Rows
                    nLineTotal += oRow("lineTotal")
                Next

                ' The footer is filled only when rows came back. Cell 5 holds the label and cell 6
                ' holds the subtotal.
                If oDt.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(nLineTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                ' After binding, each unit-price box in the child grid is set to the same Enabled
                ' state as btnApplyChanges, so raw-material prices are editable only while that
                ' button is.
                Dim gvRM As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                For Each rowRM As GridViewRow In gvRM.Rows
                    If rowRM.RowType = DataControlRowType.DataRow Then
                        Dim txtRMUnitPrice As TextBox = CType(rowRM.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txtRMUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next


            End If

        Else
            ' Collapsing only hides the panel and sets the button back to "Show". The child grid
            ' is not reloaded.
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for class "FG" (surrounding spaces ignored) with a BOM ID above zero. For
    ''' example, ("FG ", 12) gives True, while ("FG", 0) and ("RM", 12) give False.
    ''' </summary>
    Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Switches every gvList row between edit and read-only mode. The fixed inputs and the
    ''' user-defined line fields from CustomFields(g_TableNameLine) are toggled together. Each
    ''' custom-field row names its control by aliasID: a "txtU_" textbox for validationType "N" and
    ''' a "cboU_" dropdown for "V".
    ''' </summary>
    Sub EnableDisableGvList(mEnable As Boolean)

        Dim oDt As New DataTable
        oDt = CustomFields(g_TableNameLine)

        If mEnable = True Then
            For Each row In gvList.Rows

                Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                Dim cboTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)

                txtItemQty.Enabled = True
                cboTaxCode.Enabled = True
                cboWarehouse.Enabled = True
                txtDiscount.Enabled = True

                ' Finished-good parent lines with a BOM ID keep their unit price locked even in
                ' edit mode, the same test IsFG makes. The label text is compared with 0 as a
                ' number, so a blank or non-numeric lblBomID makes this throw.
                If lblBomClass.Text = "FG" And lblBomID.Text > 0 Then
                    txtUnitPrice.Enabled = False
                Else
                    txtUnitPrice.Enabled = True
                End If

                ' If a custom field has no matching control in the row, FindControl returns
                ' Nothing and setting its property throws.
                For Each oRowDetail In oDt.Rows
                    Dim mValidation = oRowDetail("validationType")
                    If mValidation = "N" Then
                        Dim txtU_ As TextBox = DirectCast(row.FindControl("txtU_" & oRowDetail("aliasID")), TextBox)
                        txtU_.Enabled = mEnable
                    ElseIf mValidation = "V" Then
                        Dim cboU_ As DropDownList = DirectCast(row.FindControl("cboU_" & oRowDetail("aliasID")), DropDownList)
                        cboU_.Enabled = mEnable
                    End If
                Next

                ' A second pass gives the same custom-field controls the editable style
                ' "gvTextEdit". The read-only branch uses "gvText" instead.
                For Each oRowDetail In oDt.Rows
                    Dim mValidation = oRowDetail("validationType")
                    If mValidation = "N" Then
                        Dim txtU_ As TextBox = DirectCast(row.FindControl("txtU_" & oRowDetail("aliasID")), TextBox)
                        txtU_.CssClass = "gvTextEdit"
                    ElseIf mValidation = "V" Then
                        Dim cboU_ As DropDownList = DirectCast(row.FindControl("cboU_" & oRowDetail("aliasID")), DropDownList)
                        cboU_.CssClass = "gvTextEdit"
                    End If
                Next
            Next

            ' Edit mode shows column 8. The add-item link is hidden in both modes.
            gvList.Columns(8).Visible = True
            AddItemLink.Visible = False
        Else

            ' Read-only mode disables every fixed input regardless of BOM class. mEnable is False
            ' here, so the custom fields are disabled as well.
            For Each row In gvList.Rows
                Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim cboTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
                txtItemQty.Enabled = False
                txtUnitPrice.Enabled = False
                cboTaxCode.Enabled = False
                cboWarehouse.Enabled = False
                txtDiscount.Enabled = False

                For Each oRowDetail In oDt.Rows
                    Dim mValidation = oRowDetail("validationType")
                    If mValidation = "N" Then
                        Dim txtU_ As TextBox = DirectCast(row.FindControl("txtU_" & oRowDetail("aliasID")), TextBox)
                        txtU_.CssClass = "gvText"
                        txtU_.Enabled = mEnable
                    ElseIf mValidation = "V" Then
                        Dim cboU_ As DropDownList = DirectCast(row.FindControl("cboU_" & oRowDetail("aliasID")), DropDownList)
                        cboU_.CssClass = "gvText"
                        cboU_.Enabled = mEnable
                    End If
                Next
            Next
            gvList.Columns(13).Visible = False
            AddItemLink.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the print menu from active RPTLOUT layouts for module ID 53 whose docType equals
    ''' the first character of the selected document type. Clearing the menu first stops repeated
    ''' calls from stacking duplicate entries.
    ''' </summary>
    Sub GetPrintLayout()
        Dim oBase As New BasePage
        Dim oDt As New DataTable
        Dim sqlstr As String = ""
        Dim s As String = ""

        ulPrint.Controls.Clear()

        sqlstr = "SELECT layoutID,         layoutName FROM RPTLOUT" &
                 " Where isActive=1      and moduleID = '" & 53 & "'" &
                 "      and docType = '" & MySqlHelper.EscapeString(Mid(cboDocType.SelectedValue, 1, 1)) & "' "


        oDt = oBase.GetSQLQuery(sqlstr, Session("dbName"))

        For Each row In oDt.Rows
            ' Each layout becomes a list item whose link opens PrintReportForm in a new window,
            ' passing the module, layout ID and current transaction number in the query string.
            ' layoutName is written into the markup as it is.
            s = "<li style='padding-6'>" &
            "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 53 & "&l=" & row("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " &
            "         <div class='dropdown-message small'>" & row("layoutName") & "</div> " &
            "       </a> " &
            "       <div class='dropdown-divider'></div>  " &
            " </li> "
            ulPrint.Controls.Add(New LiteralControl(s))
        Next

    End Sub

    Protected Sub UploadFileAttachment_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Call FileUploadAttachment()
    End Sub

    ''' <summary>
    ''' Saves the uploaded file under ~/Uploads/&lt;branch&gt;/APReserveInvoice/&lt;transNo&gt;/ and
    ''' records it in FileAttachment, where populateFileUpload reads it back. Nothing happens when
    ''' no file was posted. The connection is opened before the Try block, so a failure to open it
    ''' propagates to the caller.
    ''' </summary>
    Sub FileUploadAttachment()
        Dim mTransNo As String = txtTransNo.Text
        Dim mBrCode As String = Session("brcode")
        Dim mUser As String = Session("usercd")

        Dim sqlStr As String = ""
        Dim oBase As New BasePage
        Dim oDT As New DataTable
        Dim oConn As New MySqlConnection
        Dim oCmd As New MySqlCommand
        Dim oTrans As MySqlTransaction
        Dim oDA As New MySqlDataAdapter
        Dim ds As New DataSet

        oConn = oBase.GetConnection(Session("dbName"))
        oConn.Open()

        oTrans = oConn.BeginTransaction(IsolationLevel.ReadCommitted)
        With oCmd
            .Connection = oConn
            .Transaction = oTrans
        End With

        Try
            If FileUploadAttatchement.HasFile Then
                ' Blocked file types are rejected before any folder is created or file written.
                If BasePage.IsBlockedUpload(FileUploadAttatchement.FileName) Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If
                Dim mFolder As String = Server.MapPath("~/Uploads/" & mBrCode & "/APReserveInvoice/" & mTransNo & "/")
                Dim mDirectory As String = mFolder

                ' The combined path is resolved to a full path and must stay inside ~/Uploads/, so
                ' a transaction number that climbs out with ".." is rejected. Path.GetFileName
                ' drops any directory part of the client-supplied name.
                If Not IsUnderFolder(Server.MapPath("~/Uploads/"), mDirectory + Path.GetFileName(FileUploadAttatchement.FileName)) Then
                    Throw New ArgumentException("Invalid transaction number or file name.")
                End If

                If Not Directory.Exists(mDirectory) Then
                    Directory.CreateDirectory(mDirectory)
                End If

                FileUploadAttatchement.SaveAs(mDirectory + Path.GetFileName(FileUploadAttatchement.FileName))
                Dim mFileName = Path.GetFileName(FileUploadAttatchement.FileName)
                ' The stored path is relative to the site root and uses forward slashes.
                ' populateFileUpload prefixes "../" when it lists the file.
                Dim oFile As String = "Uploads/" & mBrCode & "/APReserveInvoice/" & mTransNo & "/" & mFileName & ""

                sqlStr = "Insert Into FileAttachment(parentModule, transNo, addedbyUser, dtAdded, file, FilePath)" &
                            "Values( 'APReserveInvoice', '" & MySqlHelper.EscapeString(mTransNo) & "', '" & MySqlHelper.EscapeString(mUser & "") & "', now(), '" & MySqlHelper.EscapeString(mFileName) & "', '" & MySqlHelper.EscapeString(oFile) & "')"
                oBase.RunSQL(sqlStr, Session("dbName"))

                oDA.Dispose()
                oCmd.Dispose()
                oConn.Close()
                ShowPopupMessage("File Successfully Saved!", "Saved!")
            End If
        Catch ex As Exception
            ' Single quotes are removed from the message before it is passed to ShowPopupMessage.
            ' Exceptions from the checks above arrive here the same way.
            ShowPopupMessage("Error:" + Replace(ex.Message, "'", ""), "Not Saved!")
        Finally
            oConn.Close()
        End Try

        ' Runs after the Try block whether the save succeeded or failed, and hides the upload
        ' panel on the client.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideclickUpload();", True)

    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, and the base is given exactly one trailing
    ''' separator. As a result, a base of "C:\site\Uploads" does not also accept a sibling such as
    ''' "C:\site\UploadsOld\x". The comparison ignores case.
    ''' </summary>
    Private Function IsUnderFolder(ByVal baseFolder As String, ByVal target As String) As Boolean
        Dim mBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(target).StartsWith(mBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Binds gvlistFileAttachment to every attachment of module 'APReserveInvoice' whose transNo
    ''' equals txtTransNo. If txtTransNo is empty, only rows saved with an empty transNo are listed.
    ''' </summary>
    Sub populateFileUpload()

        Dim oDT As New DataTable
        Dim oBase As New BasePage
        Dim sqlStr As String = ""
        Dim mTransNo As String = txtTransNo.Text

        sqlStr = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'APReserveInvoice' " & _
                " AND transNo = '" & MySqlHelper.EscapeString(mTransNo) & "'"

        oDT = oBase.GetSQLQuery(sqlStr, Session("dbName"))

        gvlistFileAttachment.DataSource = oDT
        gvlistFileAttachment.DataBind()

    End Sub

    ''' <summary>
    ''' The list is refreshed first, so the popup that the client script opens shows current
    ''' attachments.
    ''' </summary>
    Protected Sub uploadModal_Click(sender As Object, e As System.EventArgs)
        populateFileUpload()
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "clickUpload();", True)
    End Sub
    ''' <summary>
    ''' Builds the header and line user-defined-field controls during the panel's Init, so they
    ''' exist before view state and posted values are loaded. Nothing is built while the session has
    ''' no database name.
    ''' </summary>
    Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub

End Class
