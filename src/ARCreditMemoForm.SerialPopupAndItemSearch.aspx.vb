Imports System.Data.SqlClient ' sqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lists the serial rows stored for one credit-memo line, matched on fromModule ARCM, item
    ''' code, LID and transNo, and shows each quantity converted from base items back into the
    ''' line's unit. For example, a stored qty of 24 with txtItemsPerUnitPop at 12 shows 2. The add
    ''' and auto-create handlers call it after inserting, so the grid, the running total and the
    ''' button states stay in step with the table.
    ''' </summary>
    Public Sub PopulateSerial(mTransNo As String, mItemCode As String, mLID As String)
        Dim dt = New DataTable
        Dim dba As New BasePage

        Dim sqlQuery As String = ""
        ' CDbl on txtItemsPerUnitPop runs while the string is being built, so that box must hold a
        ' number before the query is sent.
        sqlQuery = "select serialNo, " & _
                   "       ( (qty /" & CDbl(txtItemsPerUnitPop.Text) & ")) as qty, " & _
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " & _
                   "From serialtrans " & _
                   " where itemcode = '" & SqlText(mItemCode) & "' " & _
                   "   and isActive = '1' " & _
                   "   and LID = '" & SqlText(mLID) & "' " & _
                   "   and fromModule = 'ARCM' " & _
                   "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " & _
                   "Order by serialNo, dtAdded"
        dt = dba.GetSQLQuery(sqlQuery, Session("dbName"))
        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' Column 3 is shown only while Session transNo is empty, that is, while the memo has not
        ' yet been given a transaction number.
        If Session("transNo") = "" Then
            gvSerial.Columns(3).Visible = True
        Else
            gvSerial.Columns(3).Visible = False
        End If

        'total selected
        Dim pTotalSelected As Double = 0
        ' In batch-style entry (txtQtyPop enabled), the total is the sum of the converted
        ' quantities. Otherwise each row is one base item, so the total is the row count over
        ' items per unit; for example, 24 rows at 12 per unit gives 2.
        If txtQtyPop.Enabled = True Then
            For Each row As Object In dt.Rows
                pTotalSelected += CDbl(row("qty"))
            Next
        Else
            pTotalSelected = dt.Rows.Count / CDbl(txtItemsPerUnitPop.Text)
        End If
        ' Six decimals are kept because dividing by items per unit can give fractions.
        lblTotalSelected.Text = FormatNumber(pTotalSelected, 6)

        ' Once the total reaches the line quantity, both ways of adding are switched off. Below
        ' that, Add stays on. Auto-create is allowed only while nothing is selected, because it
        ' always generates the full line quantity at once.
        If pTotalSelected = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
            btnAutoCreate.Enabled = False
        Else
            If pTotalSelected <> 0 Then
                btnAutoCreate.Enabled = False
            Else
                btnAutoCreate.Enabled = True
            End If

            btnAddSerialNoPop.Enabled = True

        End If

        ' A memo with a transaction number gets a view-only popup with a single Close button. An
        ' unsaved one shows Cancel and labels the other button Apply.
        If Trim(Session("transNo")) <> "" Then
            btnSerialPopCancel.Visible = False
            btnSerialPopClose.Text = "Close"
        Else
            btnSerialPopCancel.Visible = True
            btnSerialPopClose.Text = "Apply"
        End If
    End Sub

    ''' <summary>
    ''' Chooses its source by mTransNo. When it is empty, the grid is editable and lists available
    ''' stock serials from OSRI (status '0', remqty above 0), each paired with any qty the current
    ''' user has already staged in serialtrans under an empty transNo. Otherwise it lists only that
    ''' transaction's serialtrans rows, with the grid disabled and Add hidden. The parameters are
    ''' untyped, so UCase and Trim receive them as Object.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy)
        Dim dt = New DataTable
        Dim dba As New BasePage

        Dim sqlQuery As String = ""
        ' sqlQuery2 is never assigned, so concatenating it adds nothing to the query.
        Dim sqlQuery2 As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        'populate PO serials
        If Trim(mTransNo) = "" Then
            sqlQuery = "select serialNo, " & _
                       "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                       "       ifNull(remqty, 0) as remqty, " & _
                       "       ifNull((Select qty " & _
                       "               From serialtrans  " & _
                       "                where itemcode = '" + SqlText(mItemCode) + "' " & _
                       "                  and serialNo = O.serialNo " & _
                       "                  and addedByUser = '" & SqlText(Session("usercd")) & "' " & _
                       "                  and isActive = '1' " & _
                       "                  and fromModule = 'ARCM' " & _
                       "                  and transNo = '' " & _
                       "             ), 0) as qty " & _
                       "From OSRI O " & _
                       "where itemcode = '" & SqlText(mItemCode) & "' " & _
                       "   and `status` = '0' " & _
                       "   and  ifNull(remqty, 0) > 0 " & _
                       sqlQuery2 & _
                       "Order by expirationdate, dtAdded"
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True

        Else
            sqlQuery = "select serialNo, " & _
                       "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                       "       ifNull(remqty, 0) as remqty, " & _
                       "       ifNull(qty, 0) as qty " & _
                       "From serialtrans  " & _
                       " where itemcode = '" + SqlText(mItemCode) + "' " & _
                       "   and isActive = '1' " & _
                       "   and fromModule = 'ARCM' " & _
                       "   and transNo = '" + SqlText(Trim(mTransNo)) + "' " & _
                       "Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If


        dt = dba.GetSQLQuery(sqlQuery, Session("dbName"))
        gvSerial.DataSource = dt
        gvSerial.DataBind()

        Dim mTotalSelectedQty As Double = 0
        ' The total is read from each row's txtSelected box before the SERIAL branch below
        ' overwrites that box with "1". It therefore reflects the bound quantities, not the forced
        ' value. CDbl raises an error if a box is blank. The string is converted implicitly when
        ' added to the Double total.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then

                Dim mSelectedQty As String = CType(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                If CDbl(mSelectedQty) > 0 Then
                    Dim chkBxSelect As CheckBox = CType(row.Cells(0).FindControl("chkRow"), CheckBox)
                    chkBxSelect.Checked = True
                    mTotalSelectedQty = mTotalSelectedQty + mSelectedQty
                End If

                Dim txtField As TextBox = CType(row.Cells(4).FindControl("txtSelected"), TextBox)
                ' UCase makes the match case-insensitive. SERIAL fixes each row at 1 and locks the
                ' box, BATCH lets the user edit it, and any other value leaves the box as bound.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtField.Enabled = False
                    txtField.Text = "1"
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    txtField.Enabled = True
                End If


            End If
        Next

        lblTotalSelected.Text = FormatNumber(mTotalSelectedQty, 6)
    End Sub

    ''' <summary>
    ''' Validates the popup inputs, inserts one serialtrans row for the current line, then rebuilds
    ''' the list. The client script is registered again because the postback would otherwise leave
    ''' the popup closed.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim dt = New DataTable
        Dim dba As New BasePage

        Dim sqlQuery As String = ""
        ' The expiration date is optional. Blank or unparseable text becomes SQL null in the
        ' insert.
        Dim mExpirationDate As Nullable(Of DateTime)
        If IsDate(txtExpirationDate.Text) Then
            mExpirationDate = CDate(txtExpirationDate.Text)
        Else
            mExpirationDate = Nothing
        End If

        lblSerialPopStat.Text = ""

        ' Each failed check sets the message and reopens the popup so the message is visible. It
        ' then exits without touching the table.
        If Trim(txtSerialNoPop.Text) = "" Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a serial no."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        If IsNumeric(txtQtyPop.Text) = False Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a valid numeric value."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' This check compares only this one entry with txtItemQtyPop. Rows already added are not
        ' counted here; PopulateSerial handles the running total.
        If CDbl(txtQtyPop.Text) > CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Adding Failed! The qty for this batch must not be greater than the qty indicated for the item."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' qty and remQty are both stored in base items, quantity times items per unit; for
        ' example, 3 × 12 stores 36. transNo comes from Session, so it is empty while the memo is
        ' unsaved, which is the form the staged-qty subquery above looks for. LID ties the row to
        ' the line that PopulateSerial filters on.
        sqlQuery = "Insert Into serialtrans ( " & _
                   "   fromModule, " & _
                   "   transNo, " & _
                   "   itemCode, " & _
                   "   serialNo, " & _
                   "   qty, " & _
                   "   remQty, " & _
                   "   expirationdate, " & _
                   "   LID, " & _
                   "   isActive, " & _
                   "   addedByUser, " & _
                   "   dtAdded  " & _
                   ") Values ( " & _
                   "    'ARCM', " & _
                   "   '" + SqlText(Trim(Session("transNo"))) + "', " & _
                   "   '" + SqlText(Trim(txtItemCodePop.Text)) + "', " & _
                   "   '" + SqlText(Trim(txtSerialNoPop.Text)) + "', " & _
                   "   '" + CStr(CDbl(txtQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text)) + "', " & _
                   "   '" + CStr(CDbl(txtQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text)) + "',     " & _
                       IIf(Not IsNothing(mExpirationDate), "'" + Format(mExpirationDate, "yyyy-MM-dd") + "'", "null") & ", " & _
                   "   '" & SqlText(txtItemLineID.Text) & "'," & _
                   "   '1', " & _
                   "   '" & SqlText(Trim(Session("usercd"))) & "', " & _
                   "   now() " & _
                   ")"
        ' The refresh must use the same transNo, item code and line ID as the insert, or the new
        ' row would not appear in the grid.
        dba.RunSQL(sqlQuery, Session("dbName"))
        txtSerialNoPop.Text = ""
        lblSerialPopStat.Text = ""

        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), Trim(txtItemLineID.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' Searches by document type and shows at most 20 matches in gvItemList. Service searches
    ''' postable GL accounts in oact (validFor 'N') by code or name. Every other type searches sales
    ''' items by name, manufacturer description or item code. Both queries return columns named
    ''' itmcode and itmnme, so the same grid columns bind either way.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt = New DataTable
        Dim dba As New BasePage

        Dim sqlQuery As String = ""

        Dim mDocType As String
        mDocType = cboDocType.SelectedValue

        Select Case mDocType

            Case "Service"

                sqlQuery = "select acctCode as itmcode, " & _
                       "       acctName as itmnme " & _
                       "From oact " & _
                       " where Postable = 'Y' " & _
                       "    and validFor = 'N' " & _
                       "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " & _
                       "    and (acctCode like '%" + Trim(SqlText(txtSearchItem.Text.Replace("\", "\\"))) + "%' " & _
                       "        or acctName like '%" + Trim(SqlText(txtSearchItem.Text.Replace("\", "\\"))) + "%') " & _
                       "   /*and (cast(left(acctCode,3) as unsigned) < 521 or cast(left(acctCode,3) as unsigned) > 611 )*/ " & _
                       " Order by acctCode Limit 20 "

            Case Else

                ' The left join keeps items that have no manufacturer. For those items the
                ' description is null, so they can match only by name or code.
                sqlQuery = "select itmnme, " & _
                               "       itmcode " & _
                               "From Item i " & _
                               "Left Join manufacturer mf on i.firmcode = mf.code " & _
                               "where (itmnme like '%" + Trim(SqlText(txtSearchItem.Text.Replace("\", "\\"))) + "%' " & _
                               "   or mf.description like '%" + Trim(SqlText(txtSearchItem.Text.Replace("\", "\\"))) + "%' " & _
                               "   OR i.itmcode LIKE '%" + Trim(SqlText(txtSearchItem.Text.Replace("\", "\\"))) + "%' ) " & _
                               "   And ( (i.salesItem = 1) ) " & _
                               "Order by itmnme Limit 20 "

        End Select

        dt = dba.GetSQLQuery(sqlQuery, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ' ShowSearchItem reopens the search popup after the postback so the new results are
        ' visible.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Builds serial numbers as the txtString prefix plus the txtNumber value, left-padded with
    ''' zeros to the typed length. With txtQtyPop enabled, it inserts one row carrying the whole
    ''' line quantity in base items. Otherwise it inserts one row per base item, each with qty 1,
    ''' counting upward; for example, prefix LOT, number 007 and 2 units at 3 per unit give LOT007
    ''' through LOT012.
    ''' </summary>
    Protected Sub btnAutoCreate_Click(sender As Object, e As EventArgs) Handles btnAutoCreate.Click
        Dim dt = New DataTable
        Dim dba As New BasePage

        Dim sqlQuery As String = ""

        Dim mExpirationDate As Nullable(Of DateTime)
        If IsDate(txtExpirationDate.Text) Then
            mExpirationDate = CDate(txtExpirationDate.Text)
        Else
            mExpirationDate = Nothing
        End If

        lblSerialPopStat.Text = ""

        If IsNumeric(txtNumber.Text) = False Then
            lblSerialPopStat.Text = "Auto Add Failed! Please enter a valid numeric combination for the numeric section."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim pString As String = ""
        ' PadLeft only pads and never trims. A counter that outgrows the width simply gets longer;
        ' for example, 99 then 100 with a width of 2.
        Dim mLen As Integer = Len(txtNumber.Text)
        Dim mLast As Double = txtNumber.Text

        If txtQtyPop.Enabled = True Then
            pString = txtString.Text + mLast.ToString().PadLeft(mLen, "0"c)

            sqlQuery = "Insert Into serialtrans ( " & _
                     "   fromModule, " & _
                     "   transNo, " & _
                     "   itemCode, " & _
                     "   serialNo, " & _
                     "   qty, " & _
                     "   remqty, " & _
                     "   expirationdate, " & _
                     "   LID, " & _
                     "   isActive, " & _
                     "   addedByUser, " & _
                     "   dtAdded  " & _
                     ") Values ( " & _
                     "    'ARCM', " & _
                     "   '" + SqlText(Trim(Session("transNo"))) + "', " & _
                     "   '" + SqlText(Trim(txtItemCodePop.Text)) + "', " & _
                     "   '" + SqlText(Trim(pString)) + "', " & _
                     "   '" + CStr(CDbl(txtItemQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text)) + "', " & _
                     "   '" + CStr(CDbl(txtItemQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text)) + "',     " & _
                         IIf(Not IsNothing(mExpirationDate), "'" + Format(mExpirationDate, "yyyy-MM-dd") + "'", "null") & ", " & _
                     "   '" & SqlText(txtItemLineID.Text) & "'," & _
                     "   '1', " & _
                     "   '" & SqlText(Trim(Session("usercd"))) & "', " & _
                     "   now() " & _
                     ")"
            dba.RunSQL(sqlQuery, Session("dbName"))
        Else
            ' CInt rounds the base-item count to a whole number. Each row is a separate RunSQL, so
            ' a failure partway through leaves the rows before it inserted.
            For x As Integer = 1 To CInt(CDbl(txtItemQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text))
                pString = txtString.Text + mLast.ToString().PadLeft(mLen, "0"c)

                sqlQuery = "Insert Into serialtrans ( " & _
                         "   fromModule, " & _
                         "   transNo, " & _
                         "   itemCode, " & _
                         "   serialNo, " & _
                         "   qty, " & _
                         "   remqty, " & _
                         "   expirationdate, " & _
                         "   LID, " & _
                         "   isActive, " & _
                         "   addedByUser, " & _
                         "   dtAdded  " & _
                         ") Values ( " & _
                         "    'ARCM', " & _
                         "   '" + SqlText(Trim(Session("transNo"))) + "', " & _
                         "   '" + SqlText(Trim(txtItemCodePop.Text)) + "', " & _
                         "   '" + SqlText(Trim(pString)) + "', " & _
                         "   '" + "1" + "', " & _
                         "   '" + "1" + "',     " & _
                         IIf(Not IsNothing(mExpirationDate), "'" + Format(mExpirationDate, "yyyy-MM-dd") + "'", "null") & ", " & _
                         "   '" & SqlText(txtItemLineID.Text) & "'," & _
                         "   '1', " & _
                         "   '" & SqlText(Trim(Session("usercd"))) & "', " & _
                         "   now() " & _
                         ")"
                dba.RunSQL(sqlQuery, Session("dbName"))
                mLast += 1
            Next

        End If

        ' The inputs are cleared before the refresh so the next generation starts from empty
        ' fields.
        txtSerialNoPop.Text = ""
        txtString.Text = ""
        txtNumber.Text = ""
        lblSerialPopStat.Text = ""

        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), Trim(txtItemLineID.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub

    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim sqlQuery As String = ""
        Dim dba As New BasePage

        ' Sets the header to Closed with the current time, user and module, and zeroes openqty on
        ' every line of this transaction. Because the lines are left-joined, the header is still
        ' closed when it has no lines.
        sqlQuery = "Update arcreditmemoh h " & _
                   "Left Join arcreditmemol l on h.transNo = l.transNo " & _
                   "Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & SqlText(Session("brcode")) & "' and B.warehouse = '" & SqlText(Session("fgWarehouseCode")) & "' " & _
                   "Left Join item i on i.itmcode = l.itemcd " & _
                   "SET " & _
                   "   h.`status` = 'Closed', " & _
                   "   h.`dtClosed` = now(), " & _
                   "   h.`closedByUser` = '" & SqlText(Session("usercd")) & "', " & _
                   "   h.`closedFromModule` = 'AR CM', " & _
                   "   l.`openqty` = '0' " & _
                   "Where h.transNo='" & SqlText(Trim(txtTransNo.Text)) & "' "
        dba.RunSQL(sqlQuery, Session("dbName"))

        ' Redirect sends the user back to the list page once the update has run.
        Response.Redirect("ARCreditMemoListForm.aspx")
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull. Anything else is converted to text and
    ''' escaped with MySqlHelper.EscapeString for use inside quoted SQL literals.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return MySqlHelper.EscapeString(CStr(value))
    End Function
#End If

    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub
End Class
