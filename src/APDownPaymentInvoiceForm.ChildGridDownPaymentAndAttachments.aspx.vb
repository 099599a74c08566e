Imports MySql.Data.MySqlClient
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports Newtonsoft.Json

Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Drives the line grid and attachments of the down payment invoice page. It expands a gvList
    ''' row into a child grid of raw-material lines, turns price and quantity editing on or off,
    ''' scales the header totals by a down payment percentage, builds the print-layout menu, and
    ''' saves and lists file attachments. btnApplyChanges.Enabled is shared state: while it is on,
    ''' applying a down payment is refused, and the child grid's unit-price boxes follow it. Each
    ''' upload is saved into a folder for its branch and transaction and recorded as a
    ''' FileAttachment row, and populateFileUpload lists those rows for the number in txtTransNo.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        ' CommandArgument holds the toggle state: "Show" means the panel is hidden now, and each
        ' click flips the argument and the plus/minus icon together.
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The row's data key is matched against the bomID of child lines. A key of "0" opens
            ' the panel without running a query or binding the child grid.
            Dim transNo As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvRawmaterials As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Dim dt As New DataTable
            Dim base As New BasePage
            Dim strSQL As String = ""
            If transNo <> "0" Then

                ' A blank or missing session transaction number means the document is unsaved, so
                ' its lines are found by branch and user with a blank transno and lnstatus.
                ' Otherwise they are found by the saved transno.
                If Session("transNo") = "" Then
                    strSQL = "select p.serNo, " & _
                             "       p.itemcd, " & _
                             "       p.itemnm, " & _
                             "       p.qty, " & _
                             "       p.qty as openQty, " & _
                             "       ifnull(p.UoMCode,'') as UoMCode, " & _
                             "       format(ifnull(p.unitPrice ,0), 6) as rmuprice, " & _
                             "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice, " & _
                             " 	     ifnull(p.bomID,'0') as bomID, " & _
                             "       ifnull(p.bomClass,'') as bomClass " & _
                             "From apdownpaymentinvoicel p " & _
                             "Left Join Item I on p.itemcd = I.itmcode " & _
                             "where p.transno='' " & _
                             "       and p.lnstatus='' " & _
                             "       and p.brcode='" & Session("brcode") & "'" & _
                             "       and p.usercd='" & Session("usercd") & "' " & _
                             "       and ifnull(p.bomID,'0') = '" & transNo & "' " & _
                             "       and ifnull(p.bomClass,'')='RM' " & _
                             "Order by id "
                Else
                    strSQL = "select p.serNo, " & _
                             "       p.itemcd, " & _
                             "       p.itemnm, " & _
                             "       p.qty, " & _
                             "       p.qty as openQty, " & _
                             "       ifnull(p.UoMCode,'') as UoMCode, " & _
                             "       format(ifnull(p.unitPrice ,0), 6) as rmuprice, " & _
                             "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice, " & _
                             " 	     ifnull(p.bomID,'0') as bomID, " & _
                             "       ifnull(p.bomClass,'') as bomClass " & _
                             "From apdownpaymentinvoicel p " & _
                             "Left Join Item I on p.itemcd = I.itmcode " & _
                             "where p.transno='" & Session("transNo") & "' " & _
                             "       and ifnull(p.bomID,'0') = '" & transNo & "' " & _
                             "       and ifnull(p.bomClass,'')='RM' " & _
                             "Order by id "
                End If


                dt = base.GetSQLQuery(strSQL, Session("dbName"))


                gvRawmaterials.ToolTip = transNo
                gvRawmaterials.DataSource = dt
                gvRawmaterials.DataBind()

                'compute for sub total
                Dim stotal As Double = 0
                ' totalPrice comes back as text from MySQL FORMAT with six decimals, and it is
                ' converted when added. For example, line totals of 10.5 and 2.25 give 12.75,
                ' which the footer shows as "12.750000".
                For Each row1 In dt.Rows
                    stotal += row1("totalPrice")
                Next

                ' The footer is only written when rows came back. Cells 5 and 6 must be the label
                ' and total columns of gvRawmaterials.
                If dt.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(stotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                'temporary disable accdg to the status of master
                Dim gv As GridView
                ' The child grid must sit in cell 0 of the parent row for this lookup to find it
                ' again.
                gv = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                For Each row1 As GridViewRow In gv.Rows
                    If row1.RowType = DataControlRowType.DataRow Then
                        Dim txtRMUnitPrice As TextBox = CType(row1.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txtRMUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next
            End If
        Else
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a trimmed class of "FG" with a positive bomID. For example, ("FG ", 3)
    ''' is True, while ("FG", 0) and ("RM", 3) are False.
    ''' </summary>
    Public Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Enabling always unlocks quantity, but it keeps unit price locked on finished-good parents,
    ''' using the same rule as IsFG. Column 8 is shown only while editing, and AddItemLink is hidden
    ''' in both branches.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        If mEnable Then
            For Each row In gvList.Rows
                Dim txtPRate As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)

                txtQty.Enabled = True
                ' lblBomID must hold numeric text, because the comparison with 0 converts the
                ' label to a number.
                If lblBomClass.Text = "FG" And lblBomID.Text > 0 Then
                    txtPRate.Enabled = False
                Else
                    txtPRate.Enabled = True
                End If


            Next
            gvList.Columns(8).Visible = True
            AddItemLink.Visible = False
        Else
            For Each row In gvList.Rows

                Dim txtPRate As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                txtQty.Enabled = False
                txtPRate.Enabled = False
            Next
            gvList.Columns(8).Visible = False
            AddItemLink.Visible = False
        End If
    End Sub
    Protected Sub btnApplyDP_Click(sender As Object, e As EventArgs) Handles btnApplyDP.Click
        ' The checks run in order: pending changes first, then numeric input, then range.
        If btnApplyChanges.Enabled Then
            ShowPopupMessage("Kindly click the Apply Changes first before applying a downpayment.", "Required")
            Exit Sub
        End If

        If Not IsNumeric(txtDownPaymentPercent.Text) Then
            ShowPopupMessage("Please enter a valid numeric value for DPM %", "Invalid Entry!")
            Exit Sub
        End If

        ' The accepted range is above 0 up to 100, so 0.5 and 100 pass while 0 and 101 are
        ' refused.
        If (CDbl(txtDownPaymentPercent.Text) > 100) Or (CDbl(txtDownPaymentPercent.Text) <= 0) Then
            ShowPopupMessage("Please enter a value from 1 to 100 for DPM %", "Invalid Entry!")
            Exit Sub
        End If

        ApplyDPM()
        ' ApplyDPM scales the current totals in place, so applying it twice would compound the
        ' percentage. Disabling the button blocks a second apply.
        btnApplyDP.Enabled = False
    End Sub
    ''' <summary>
    ''' Each total is multiplied by percent/100 and rounded to two places. For example, a payment
    ''' due of 1,000.00 at 30 becomes "300.00", and a non-numeric field becomes 0. The down payment
    ''' comes from the unchanged total before discount. txtDownPaymentPercent must already be
    ''' numeric, because CDbl reads it here without a check.
    ''' </summary>
    Public Sub ApplyDPM()
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtDownPayment.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) * (CDbl(txtDownPaymentPercent.Text) / 100), 2)
        Else
            txtTotalBeforeDiscount.Text = 0
            txtDownPayment.Text = 0
        End If

        If IsNumeric(txtTax.Text) Then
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

        lblDPM.Text = txtDownPaymentPercent.Text
    End Sub

    Public Sub GetPrintLayout()
        Dim base As New BasePage
        Dim dt As New DataTable
        Dim strSQL, getData As String
        strSQL = "" : getData = ""
        ' The menu is cleared first, so repeated calls do not duplicate items.
        ulPrint.Controls.Clear()

        strSQL = "SELECT layoutID, " & _
                 "        layoutName " & _
                 "FROM RPTLOUT " & _
                 "Where isActive=1 " & _
                 "     and moduleID = '" & CStr(52) & "' " & _
                 "     and docType = 'I' "

        dt = base.GetSQLQuery(strSQL, Session("dbName"))

        ' Each active layout for module 52 and docType 'I' becomes a menu item. The item opens
        ' PrintReportForm in a new window with the module, the layout ID and Session("transNo").
        For Each prow In dt.Rows

            getData = "<li style='padding-6'>" & _
                      "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" + CStr(52) + "&l=" & prow("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " & _
                      "         <div class='dropdown-message small'>" & prow("layoutName") & "</div> " & _
                      "       </a> " & _
                      "       <div class='dropdown-divider'></div>  " & _
                      " </li> "
            ulPrint.Controls.Add(New LiteralControl(getData))
        Next

    End Sub
    Protected Sub UploadFileAttachment_Click(sender As Object, e As EventArgs)
        FileUploadAttachment()
    End Sub
    Public Sub FileUploadAttachment()
        Dim ParentTransNo = txtTransNo.Text
        Dim brcode = CStr(Session("brcode"))
        Dim usercd = CStr(Session("usercd"))

        Dim savedtl As String = ""
        Dim base As New BasePage
        Dim dt As New DataTable
        Dim conn As New MySqlConnection
        Dim comm As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet

        conn = base.GetConnection(Session("dbName"))
        conn.Open()
        trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
        With comm
            .Connection = conn
            .Transaction = trans
        End With
        Try

            ' With no file chosen, nothing is saved and no message appears, but the client script
            ' at the end still runs.
            If (FileUploadAttatchement.HasFile) Then
                If BasePage.IsBlockedUpload(FileUploadAttatchement.FileName) Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If

                Dim uploadRoot As String = Server.MapPath("~/Uploads/" & brcode & "/APDownPaymentInvoice/")
                Dim sLocation As String = Server.MapPath("~/Uploads/" & brcode & "/APDownPaymentInvoice/" & ParentTransNo & "/")
                Dim loc As String = sLocation
                ' The full target path is checked before any folder is created. GetFileName drops
                ' any directory part of the uploaded name. A transaction number that climbs out of
                ' the module folder resolves outside uploadRoot and is rejected.
                If Not IsPathInsideFolder(uploadRoot, loc + System.IO.Path.GetFileName(FileUploadAttatchement.FileName)) Then
                    Throw New ArgumentException("Invalid transaction number or file name.")
                End If
                If Not System.IO.Directory.Exists(loc) Then
                    System.IO.Directory.CreateDirectory(loc)
                End If

                FileUploadAttatchement.SaveAs(loc + System.IO.Path.GetFileName(FileUploadAttatchement.FileName))
                Dim FileName As String = System.IO.Path.GetFileName(FileUploadAttatchement.FileName)
                Dim filePath As String = "Uploads/" & brcode & "/APDownPaymentInvoice/" & ParentTransNo & "/" & FileName & ""

                savedtl = "Insert Into FileAttachment(parentModule, transNo, addedbyUser, dtAdded, file, FilePath)" & _
                          "Values( 'APDownPaymentInvoice', '" & MySqlHelper.EscapeString(ParentTransNo) & "', '" & usercd & "', now(), '" & MySqlHelper.EscapeString(FileName) & "', '" & MySqlHelper.EscapeString(filePath) & "')"

                ' The file is already on disk at this point, so a failed insert leaves the saved
                ' file without a FileAttachment row.
                base.RunSQL(savedtl, Session("dbName"))

                da.Dispose()
                comm.Dispose()
                conn.Close()

                ShowPopupMessage("File Successfully Saved!", "Saved!")

            End If
        Catch ex As Exception
            ' Both the blocked-type and bad-path exceptions end up here and are reported as "Not
            ' Saved!".
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        Finally
            trans.Dispose()
            conn.Close()
        End Try

        ' This runs after success and failure alike, so the client-side upload handling always
        ' follows.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideclickUpload();", True)
    End Sub
    Private Function IsPathInsideFolder(ByVal basePath As String, ByVal targetPath As String) As Boolean
        ' The root gets exactly one trailing separator, so a sibling folder whose name only starts
        ' with the same text cannot pass as inside it.
        Dim root As String = System.IO.Path.GetFullPath(basePath).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim full As String = System.IO.Path.GetFullPath(targetPath)
        ' The comparison ignores case. The length check rejects a target that resolves to the root
        ' folder itself.
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso full.Length > root.Length
    End Function
    Public Sub populateFileUpload()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim strSQL As String = ""
        Dim transNoOld As String = txtTransNo.Text
        ' Attachments are listed for whatever number is in txtTransNo now, with each stored path
        ' prefixed by '../'.
        strSQL = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'APDownPaymentInvoice' " & _
                 " AND transNo = '" & MySqlHelper.EscapeString(transNoOld) & "'"
        dt = base.GetSQLQuery(strSQL, Session("dbName"))

        gvlistFileAttachment.DataSource = dt
        gvlistFileAttachment.DataBind()
    End Sub
    Protected Sub uploadModal_Click(sender As Object, e As EventArgs)
        ' The attachment grid is filled before the client script opens the upload dialog, so the
        ' dialog shows the current list.
        populateFileUpload()
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "clickUpload();", True)
    End Sub

End Class
