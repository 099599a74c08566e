' Loads a return document's header state and line grid into the page. LoadData branches on
' Session("transNo"). When it is empty, it prepares a new document with defaults and a generated
' number. Otherwise it shows an existing one through ViewData and sets the buttons from lblStatus
' and lblApprovalStatus. It then calls PopulateItems, sets whether the grid can be edited, and
' lets Session("EditMode") override the earlier settings. PopulateItems and DisplayChild read
' returnl lines (joined to Item) into gvList and the nested raw-material grids, flagging
' serial-count mismatches and summing totals. Every session value spliced into their SQL passes
' through EscapeSqlValue.
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports BeldeTix.QuadLibrary.QShared
Imports BeldeTix.QuadLibrary.BaseCurrency
Imports BeldeTix.QuadLibrary.BaseDocCurrency
Imports Newtonsoft.Json
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports BeldeTix.QuadLibrary.SerialNumber
Imports BeldeTix.QuadLibrary.StringsConvertion
Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The steps run in a fixed order: header and button state, then PopulateItems, then grid
    ''' editability, then the edit-mode override. Each later step overwrites properties set by
    ''' earlier ones, so the edit-mode block must stay last.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            ' Both dates are written month first with "MM/dd/yyyy", while the delivery date starts
            ' blank.
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            ' GetSession runs only after ClearFields and the defaults above, so any values it
            ' restores are not wiped by them.
            GetSession()

            ' RemoveUnSavedLine is called only when the customer code is still blank after
            ' GetSession.
            If Trim(txtCustomerCode.Text) = "" Then
                RemoveUnSavedLine()
            End If

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False
            ' Prints is enabled only for Draft, Closed or Open. With lblStatus just set to "New",
            ' it ends up disabled unless GetSession changed the label.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            ' TryCast gives Nothing when ActionPanel has no Button with this ID, so the check
            ' keeps a missing control from raising an error.
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then btnAddNew.Visible = False

            txtCustomerCode.Focus()

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False

            btnCopyFrom.Enabled = False

            lnkSearchCustomer.Style("display") = "inline"

        Else
            ' The status and approval checks below read labels after ViewData has run, so ViewData
            ' must come before them.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then btnAddNew.Visible = True
            btnEdit.Visible = True

            ' A closed document keeps Prints available but cannot be edited.
            If lblStatus.Text = "Closed" Then
                btnClose.Visible = False
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            lnkSearchCustomer.Style("display") = "none"

            btnCopyFrom.Enabled = False
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            ' Any approval status other than blank or "For Edit" hides and disables both Edit and
            ' Close.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If

            ' This runs after the approval check, so an Open document shows Close again even if
            ' that check hid it. Editing and all serial-number entry controls are turned off.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = True
                btnClose.Enabled = True
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = False
                btnAutoCreate.Enabled = False
                btnManualAddSerialNoPop.Enabled = False
                txtQtyPop.Enabled = False
                txtString.Enabled = False
                txtNumber.Enabled = False
                txtSerialNoPop.Enabled = False
                txtExpirationDate.Enabled = False
            ElseIf lblStatus.Text = "Draft" And
                (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And
                lblAddedByUser.Text = Session("usercd") Then
                ' Post reappears for a Draft only when its approval status is blank, Approved or
                ' For Edit, and Session("usercd") matches the user who added it.
                btnPost.Visible = True
            End If
        End If
        ' Runs for both new and existing documents, after the header branch has set
        ' Session-dependent controls.
        PopulateItems()

        ' A new document's grid is locked only when Session("EnableEdit") is "True". An existing
        ' document's grid is always locked here, unless the edit-mode block below unlocks it.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            Else
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            End If
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

        ' The session value is trimmed, so " True " also counts. This reopens the fields, buttons
        ' and grid that the existing-document branch had locked.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            btnCopyFrom.Enabled = False
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then btnAddNew.Visible = False
            btnEdit.Visible = False
            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If
    End Sub

    ''' <summary>
    ''' Chooses unsaved or saved lines, binds gvList, highlights serial mismatches and refreshes the
    ''' totals.
    ''' </summary>
    Sub PopulateItems()
        Dim dt As New DataTable
        Dim db As New BasePage
        Dim sql As String = ""
        Dim customFields As String = ""
        Dim dtCustomFields As New DataTable
        ' Each custom-field row adds a trailing-comma column. For example, aliasID "Color" gives
        ' "ifnull(U_Color,'') as U_Color,", which is followed in the SELECT by returnReason. With
        ' no rows the string stays empty and the SELECT is unchanged.
        dtCustomFields = Me.CustomFields(g_TableNameLine)
        For Each col As DataRow In dtCustomFields.Rows
            If Trim(customFields) = "" Then
                customFields = "ifnull(U_" & col("aliasID") & ",'') as U_" & col("aliasID") & ","
            Else
                customFields = customFields & "ifnull(U_" & col("aliasID") & ",'') as U_" & col("aliasID") & ","
            End If
        Next
        If Session("transNo") = "" Then
            ' Unsaved lines are those with empty transno and lnstatus for the session's branch and
            ' user, so openqty simply mirrors qty. lineTotal takes the local total when
            ' lineCurrency is 'PHP' and the foreign total otherwise. noOfSerial is 0 for items
            ' managed by 'None'. For other items it is the summed qty of active RETURN serialtrans
            ' rows for the item, the trimmed transNo and the current user.
            sql = "select p.serNo, " & _
        "       p.itemcd, " & _
        "       p.itemnm, " & _
        "       p.qty, " & _
        "       p.qty as openqty, " & _
        "       p.wrhse, " & _
        "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
        "       ifnull(p.UoMCode,'') as UoMCode, " & _
        "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
        "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
        "       ifnull(p.bomID,'0') as bomID, " & _
        "       ifnull(p.bomClass,'') as bomClass, " & _
        "       p.discount, " & _
        "       p.inventoryUoM, " & _
        "       p.ItemsPerUnit, " & _
        "       p.taxCode, " & customFields & _
        "       ifnull(p.returnReason,'') as returnReason, " & _
        "       p.taxAmount, " & _
        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
        " else p.lineTotalForeign end),0)),6) as lineTotal, " & _
        "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
        "       (Case Ifnull(i.manageItemBy,'None') " & _
        "           When 'None' then 0 " & _
        "           Else Ifnull(( " & _
        "                       Select sum(qty)  " & _
        "                       From serialtrans  " & _
        "                       where itemcode = p.itemcd " & _
        "                               and isActive = '1' " & _
        "                               and fromModule = 'RETURN' " & _
        "                               and transNo = '" & EscapeSqlValue(Trim(Session("transNo"))) & "' " & _
        "                               and addedByUser = '" & EscapeSqlValue(Trim(Session("usercd"))) & "' " & _
        "                      ),0) " & _
        "       End) as noOfSerial, " & _
        "       ifnull(p.bomID,'0') as bomID, " & _
        "       ifnull(p.bomClass,'') as bomClass, " & _
        "       p.lineCurrency, " & _
        "       p.currencyCode, " & _
        "       p.wrhse, " & _
        "       p.dellID, " & _
        "        ifnull(ocrCode,'') as ocrCode," & _
        "        ifnull(ocrCode2, '') as ocrCode2," & _
        "        ifnull(ocrCode3,'') as ocrCode3," & _
        "        ifnull(ocrCode4,'') as ocrCode4," & _
        "        ifnull(ocrCode5,'') as ocrCode5" & _
        " From returnl p " & _
        "Left Join Item I on p.itemcd = I.itmcode" & _
        " where p.transno=''" & _
        "       and p.lnstatus=''" & _
        "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" & _
        "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " & _
        "       /*and ( " & _
        "                (ifnull(p.bomID,'0') = 0) " & _
        "                or " & _
        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
        "           )*/ " & _
        "Order by p.dtAdded desc "
        Else
            ' Saved lines are selected only by transno and keep their stored openqty. Their serial
            ' count is not restricted to the current user.
            sql = "select p.serNo, " & _
                    "       p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty, " & _
                    "       p.openqty, " & _
                    "       p.wrhse, " & _
                    "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                    "       ifnull(p.UoMCode,'') as UoMCode, " & _
                    "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                    "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                    "       ifnull(p.bomID,'0') as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass, " & _
                    "       p.discount, " & _
                    "       p.inventoryUoM, " & _
                    "       p.ItemsPerUnit, " & _
                    "       p.taxCode, " & customFields & _
                    "       ifnull(p.returnReason,'') as returnReason, " & _
                    "       p.taxAmount, " & _
                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                    " else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                    "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                    "       (Case Ifnull(i.manageItemBy,'None') " & _
                    "           When 'None' then 0 " & _
                    "           Else Ifnull(( " & _
                    "                       Select sum(qty)  " & _
                    "                       From serialtrans  " & _
                    "                       where itemcode = p.itemcd " & _
                    "                               and isActive = '1' " & _
                    "                               and fromModule = 'RETURN' " & _
                    "                               and transNo = '" & EscapeSqlValue(Trim(Session("transNo"))) & "' " & _
                    "                      ),0) " & _
                    "       End) as noOfSerial, " & _
                    "       ifnull(p.bomID,'0') as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass, " & _
                    "       p.lineCurrency, " & _
                    "       p.currencyCode, " & _
                    "       p.wrhse, " & _
                    "       p.dellID, " & _
        "        ifnull(ocrCode,'') as ocrCode," & _
        "        ifnull(ocrCode2, '') as ocrCode2," & _
        "        ifnull(ocrCode3,'') as ocrCode3," & _
        "        ifnull(ocrCode4,'') as ocrCode4," & _
        "        ifnull(ocrCode5,'') as ocrCode5" & _
                    " From returnl p " & _
                    "Left Join Item I on p.itemcd = I.itmcode" & _
                    " where p.transno='" & EscapeSqlValue(Session("transNo")) & "' " & _
                    "       /*and ( " & _
                    "                (ifnull(p.bomID,'0') = 0) " & _
                    "                or " & _
                    "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                    "           )*/ " & _
                    "Order by p.dtAdded desc "
        End If

        ' Queries the database named in Session("dbName"). Rows come newest first because of the
        ' dtAdded descending order.
        dt = db.GetSQLQuery(sql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
        ' The warehouse dropdown follows the first, and therefore most recently added, line.
        If dt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dt.Rows(0)("wrhse").ToString
        End If

        ' Column 8 is addressed by position, so reordering gvList columns changes which column
        ' this shows or hides.
        If Session("transNo") = "" Then
            gvList.Columns(8).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = False
        End If
        Dim total As Double = 0
        Dim totalQty As Double = 0
        Dim Index As Integer = 0
        ' Index walks gvList.Rows in step with dt.Rows, so this relies on the grid rendering
        ' exactly one row per data row.
        For Each row As DataRow In dt.Rows
            ' lineTotal and qty arrive as query values and are converted with CDbl before summing.
            total = total + CDbl(row("lineTotal"))
            totalQty = totalQty + CDbl(row("qty"))
            ' VB And binds tighter than Or, so this reads: managed by something other than None,
            ' and either no BOM or a BOM raw-material line. For example, qty 5 with noOfSerial 3
            ' turns the row LightYellow, while 5 and 5 makes it White. Items managed by None keep
            ' their default colour.
            If UCase(row("manageItemBy")) <> "NONE" And ((row("bomID") = "0") Or (row("bomID") <> "0") And (row("bomClass") = "RM")) Then
                If CDbl(row("qty")) <> CDbl(row("noOfSerial")) Then
                    gvList.Rows(Index).BackColor = System.Drawing.Color.LightYellow
                Else
                    gvList.Rows(Index).BackColor = System.Drawing.Color.White
                End If
            End If
            Index += 1
        Next
        ' The raw sum goes into txtTotalBeforeDiscount unformatted, while quantity is shown with
        ' six decimals. ComputeTotalPaymentDue runs after both are written.
        txtTotalBeforeDiscount.Text = total
        lblTotalQty.Text = FormatNumber(totalQty, 6)
        ComputeTotalPaymentDue()
    End Sub

    ''' <summary>
    ''' Fills the gvRawmaterials grid nested in one gvList row. When bomID is "0", nothing is
    ''' queried or bound.
    ''' </summary>
    Public Sub DisplayChild(ByRef row As GridViewRow, ByRef bomID As String)
        Dim gv As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
        Dim dt As New DataTable
        Dim db As New BasePage
        Dim sql As String = ""

        If bomID <> "0" Then
            If Session("transNo") = "" Then
                ' Selects only RM lines of this BOM, using the same unsaved-line filters as
                ' PopulateItems. totalPrice is unitPrice times qty, for example 2.5 × 4 =
                ' 10.000000. Lines are ordered by dellID.
                sql = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.qty as openQty, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       format(ifnull(p.unitPrice ,0), 6) as rmuprice, " & _
                "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice,  " & _
                "       Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                "       (Case Ifnull(i.manageItemBy,'None') " & _
                "           When 'None' then 0 " & _
                "           Else Ifnull(( " & _
                "                       Select sum(qty)  " & _
                "                       From serialtrans  " & _
                "                       where itemcode = p.itemcd " & _
                "                               and isActive = '1' " & _
                "                               and fromModule = 'RETURN' " & _
                "                               and transNo = '" & EscapeSqlValue(Trim(Session("transNo"))) & "' " & _
                "                               and addedByUser = '" & EscapeSqlValue(Trim(Session("usercd"))) & "' " & _
                "                      ),0) " & _
                "       End) as noOfSerial, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass" & _
                " From returnl p " & _
                "Left Join Item I on p.itemcd = I.itmcode" & _
                " where p.transno=''" & _
                "       and p.lnstatus=''" & _
                "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" & _
                "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " & _
                "       and ifnull(p.bomID,'0') = '" & EscapeSqlValue(bomID) & "' " & _
                "       and ifnull(p.bomClass,'')='RM' " & _
                "Order by dellID "
            Else
                ' For a saved document, lines are matched by transno alone and the serial count is
                ' not limited to the current user.
                sql = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.openQty as openQty, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       format(ifnull(p.unitPrice ,0), 6) as rmuprice, " & _
                "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice,  " & _
                "       Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                "       (Case Ifnull(i.manageItemBy,'None') " & _
                "           When 'None' then 0 " & _
                "           Else Ifnull(( " & _
                "                       Select sum(qty)  " & _
                "                       From serialtrans  " & _
                "                       where itemcode = p.itemcd " & _
                "                               and isActive = '1' " & _
                "                               and fromModule = 'RETURN' " & _
                "                               and transNo = '" & EscapeSqlValue(Trim(Session("transNo"))) & "' " & _
                "                      ),0) " & _
                "       End) as noOfSerial, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass" & _
                " From returnl p " & _
                "Left Join Item I on p.itemcd = I.itmcode" & _
                " where p.transno='" & EscapeSqlValue(Session("transNo")) & "' " & _
                "       and ifnull(p.bomID,'0') = '" & EscapeSqlValue(bomID) & "' " & _
                "       and ifnull(p.bomClass,'')='RM' " & _
                "Order by dellID "
            End If

            dt = db.GetSQLQuery(sql, Session("dbName"))

            ' The nested grid carries its bomID in ToolTip.
            gv.ToolTip = bomID
            gv.DataSource = dt
            gv.DataBind()

            Dim total As Double = 0
            Dim Index As Integer = 0
            For Each dr As DataRow In dt.Rows
                ' totalPrice is a formatted query value added through implicit conversion.
                total = total + dr("totalPrice")
                ' The query already limits rows to RM lines of a non-zero BOM, so in practice only
                ' manageItemBy decides. A mismatch clears the CSS class and sets LightYellow,
                ' while a match applies "myclass".
                If UCase(dr("manageItemBy")) <> "NONE" And ((dr("bomID") = "0") Or (dr("bomID") <> "0") And (dr("bomClass") = "RM")) Then
                    If CDbl(dr("qty")) <> CDbl(dr("noOfSerial")) Then
                        gv.Rows(Index).CssClass = ""
                        gv.Rows(Index).BackColor = System.Drawing.Color.LightYellow
                    Else
                        gv.Rows(Index).CssClass = "myclass"
                    End If
                End If
                Index += 1
            Next
            ' The footer label and subtotal are written only when there are lines, in cells 5 and
            ' 6 by position. For example, totals of 10 and 2.5 show as 12.500000.
            If dt.Rows.Count > 0 Then
                gv.FooterRow.Cells(5).Text = " Subtotal:"
                gv.FooterRow.Cells(6).Text = FormatNumber(total, 6)
                gv.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
            End If
        End If

    End Sub

    ''' <summary>
    ''' CStr(value) &amp; "" turns a missing session value into an empty string before escaping. The
    ''' result is meant to sit between single quotes in the SQL text.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function
End Class
