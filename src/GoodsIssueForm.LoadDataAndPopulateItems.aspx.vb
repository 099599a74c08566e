' Prepares the goods issue page in one of two modes chosen by Session("transNo"): empty means a
' new entry, anything else means an existing transaction shown read-only. LoadData sets header
' fields and button states, calls PopulateItems to bind the line grid, then adjusts grid
' editability. It ends with an edit-mode block that can reopen an existing transaction.
' PopulateItems builds a SQL query from session values and custom field aliases, binds the result
' to gvList, totals quantities and marks lines whose serial count differs from their quantity.
' Later steps overwrite earlier ones, so the order of the blocks decides what the user finally
' sees.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports BeldeTix.ClsFunction
Imports BeldeTix.ModTables

Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    Public Sub LoadData()
        ' A missing session value also compares equal to "" under VB's loose Object comparison, so
        ' a fresh session lands in the new-entry branch.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            ' The default warehouse is preselected only when the user has one; otherwise the combo
            ' keeps whatever ClearFields left.
            If Trim(Session("U_defaultWarehouse")) <> "" Then
                cboFromWarehouse.SelectedValue = Session("U_defaultWarehouse")
            End If

            ' Dates are written month first, e.g. March 5 becomes 03/05/yyyy.
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"

            GetSession()

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True

            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            ' FindControl returns Nothing when the panel has no such control, and TryCast gives
            ' Nothing for a non-Button, so the guard covers both cases.
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            ' The status and approval checks below read the labels as they are after
            ' InitializeSession, ViewData and GetPrintLayout run, so those calls must stay before
            ' them.
            EnableFields(False)

            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()


            btnPost.Visible = False
            btnCancel.Visible = False

            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = True
            End If
            btnEdit.Visible = True
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            ' Edit stays available only while the approval status is blank or "For Edit"; any
            ' other approval state hides it.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Visible = False
            End If

            If lblStatus.Text = "Posted" Then
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnEdit.Visible = False
            Else
                ' Post reappears only for a Draft whose approval is blank, Approved or For Edit,
                ' and only when the signed-in user code matches the user shown as having added it.
                If lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                    btnPost.Visible = True
                End If
            End If
        End If

        ' PopulateItems sets grid editability and Add Item visibility itself; the blocks below run
        ' afterwards and override the grid state and the Apply Changes button.
        PopulateItems()

        If Session("transNo") = "" Then
            ' For a new entry, EnableEdit "True" locks the grid and Apply Changes; any other value
            ' leaves both usable.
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

        ' This runs last, so for an existing transaction in edit mode it wins over everything
        ' above. It gives the same buttons as a new entry, with the grid editable and Edit hidden.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True

            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If

            btnEdit.Visible = False
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If
    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value can sit inside a single-quoted SQL
    ''' literal, e.g. O'Neil\A becomes O''Neil\\A. Nothing and DBNull both give "".
    ''' </summary>
    Private Function EscapeSqlLiteral(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return Replace(Replace(CStr(value), "\", "\\"), "'", "''")
    End Function

    Sub PopulateItems()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim sortColumn As String = ""
        Dim sql As String = ""
        Dim dt_customFormat As DataTable

        ' Each custom line field adds a select item with a trailing comma, e.g. aliasID "Color"
        ' adds "ifnull(U_Color,'') as U_Color,". With no custom fields sortColumn stays "" and the
        ' query goes straight to the next fixed column.
        dt_customFormat = CustomFields(g_TableNameLine)

        For Each row In dt_customFormat.Rows
            If Trim(sortColumn) = "" Then
                sortColumn = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            Else
                sortColumn = sortColumn & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            End If
        Next

        ' New entries list unsaved lines, those with blank transno and lnstatus, for the current
        ' branch and user. Existing ones list every line with that transno. noOfSerial is 0 for
        ' items managed by 'None'. Otherwise it is the summed quantity of active GI serial records
        ' for the line, and existing transactions also filter those records by transNo.
        If Session("transNo") = "" Then
            sql = "select p.itemcd, " & _
                  "       p.itemnm, " & _
                  "       p.qty, " & _
                  "        p.gissuelID as lineID, " & _
                  "        ifnull(b.onhand,0) as availableQty," & _
                  "       ifnull(p.unitprice,0) as unitprice," & _
                  "       ifnull(p.glaccount,'') as glaccount," & _
                  "       ifnull(p.uomCode,'') as uomCode, " & _
                  " " & sortColumn & _
                  "       ifnull(p.fromwarehouse,'') as fromwarehouse, " & _
                  "        i.manageItemBy," & _
                  "        (Case i.manageItemBy " & _
                  "           When 'None' then 0 " & _
                  "           Else Ifnull(( " & _
                  "                       Select sum(qty) " & _
                  "                        From serialtrans " & _
                  "                         where lid = p.gissuelID " & _
                  "                               and isActive = '1' " & _
                  "                               and fromModule = 'GI' " & _
                  "                      ),0) " & _
                  "       End) as noOfSerial, " & _
                  "       ifnull(ocrCode,'') as ocrCode, " & _
                  "       ifnull(ocrCode2, '') as ocrCode2, " & _
                  "       ifnull(ocrCode3,'') as ocrCode3, " & _
                  "       ifnull(ocrCode4,'') as ocrCode4, " & _
                  "       ifnull(ocrCode5,'') as ocrCode5 " & _
                  "From gissuel p " & _
                  "Left Join Item I on p.itemcd = I.itmcode " & _
                  "Left Outer Join itembranch b " & _
                  "on i.itmcode=b.itemcode " & _
                  "and b.brcode = p.brcode " & _
                  "and b.warehouse = p.fromwarehouse " & _
                  "where p.transno='' " & _
                  "       and p.lnstatus='' " & _
                  "       and p.brcode='" & EscapeSqlLiteral(Session("brcode")) & "'" & _
                  "       and p.usercd='" & EscapeSqlLiteral(Session("usercd")) & "' " & _
                  "Order by p.dtAdded desc "
        Else
            sql = "select p.itemcd, " & _
                 "       p.itemnm, " & _
                 "       p.qty, " & _
                 "        p.gissuelID as lineID, " & _
                 "        ifnull(b.onhand,0) as availableQty," & _
                 "       ifnull(p.unitprice,0) as unitprice," & _
                 "       ifnull(p.glaccount,'') as glaccount," & _
                 "       ifnull(p.uomCode,'') as uomCode, " & _
                 "        ifnull(p.fromwarehouse,'') as fromwarehouse, " & _
                 "        i.manageItemBy," & _
                 "        (Case i.manageItemBy " & _
                 "           When 'None' then 0 " & _
                 "           Else Ifnull(( " & _
                 "                       Select sum(qty) " & _
                 "                        From serialtrans " & _
                 "                         where lid = p.gissuelID " & _
                 "                               and isActive = '1' " & _
                 "                               and fromModule = 'GI' " & _
                 "                               and transNo = '" & EscapeSqlLiteral(Trim(Session("transNo"))) & "' " & _
                 "                      ),0) " & _
                 "       End) as noOfSerial," & _
                 " " & sortColumn & _
                 "       ifnull(ocrCode,'') as ocrCode, " & _
                 "       ifnull(ocrCode2, '') as ocrCode2, " & _
                 "       ifnull(ocrCode3,'') as ocrCode3, " & _
                 "       ifnull(ocrCode4,'') as ocrCode4, " & _
                 "       ifnull(ocrCode5,'') as ocrCode5 " & _
                 "From gissuel p " & _
                 "Left Join Item I on p.itemcd = I.itmcode " & _
                 "Left Outer Join itembranch b " & _
                 "on i.itmcode=b.itemcode " & _
                 "and b.brcode = p.brcode " & _
                 "and b.warehouse = p.fromwarehouse " & _
                 "where p.transno='" & EscapeSqlLiteral(Session("transNo")) & "' " & _
                 "Order by p.dtAdded desc "
        End If

        dt = base.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

        Dim lQty As Double = 0
        Dim i As Integer = 0
        ' The index i pairs each data row with gvList.Rows(i), which assumes the grid renders one
        ' row per data row in the same order.
        For Each r As Object In dt.Rows
            lQty = lQty + CDbl(r("qty"))
            ' Each row overwrites the selection, so the combo ends on the last row's warehouse.
            ' With dtAdded descending, that is the earliest-added line.
            cboFromWarehouse.SelectedValue = r("fromwarehouse")

            ' Serial-managed lines are tinted yellow while their serial count falls short of or
            ' exceeds the quantity, e.g. qty 5 with 3 serials. Lines managed by 'None' keep the
            ' grid's default color.
            If UCase(r("manageItemBy")) <> "NONE" Then
                If CDbl(r("qty")) <> CDbl(r("noOfSerial")) Then
                    gvList.Rows(i).BackColor = Color.LightYellow
                Else
                    gvList.Rows(i).BackColor = Color.White
                End If
            End If
            i = i + 1
        Next

        ' Quantities are totalled as Double and shown with six decimals, e.g. 2 and 3.5 give
        ' 5.500000.
        lblTotalQty.Text = FormatNumber(lQty, 6)


        ' Once any line exists, the header warehouse and type can no longer be changed. With no
        ' lines, their enabled state is left as set earlier.
        If dt.Rows.Count > 0 Then
            cboFromWarehouse.Enabled = False
            cboType.Enabled = False
        End If

        ' Columns are addressed by position, so reordering the grid markup changes which columns
        ' these lines affect. Column 8 is hidden in both modes, and column 7 shows only for new
        ' entries.
        If Session("transNo") = "" Then
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = True
            EnableDisableGvList(True)
        Else
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = False
            EnableDisableGvList(False)
        End If

        ' Only the exact value "N" hides columns 5 and 6; any other value, including empty, shows
        ' them.
        If Session("Q_GoodsIssueShowPriceGlaccount") = "N" Then
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
        Else
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = True
        End If
    End Sub

End Class
