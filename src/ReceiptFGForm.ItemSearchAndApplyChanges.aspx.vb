' Implements the item search popup, the selection of searched items, and the edit-and-apply cycle
' for the production receipt lines shown in gvList. btnSearchItem_Click fills gvItemList and
' reopens the popup on the client. btnSelect_Click passes each checked code to AddItem, saves the
' session and redirects to the same URL. btnEditList_Click and btnApplyChanges_Click switch the
' grid between editable and locked through EnableDisableGvList. Apply writes every data row back
' by line ID and then rebinds through PopulateItems. ShowAndHideDimension relabels or hides the
' dimension columns of a grid from the dimension table.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ReceiptFGForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The first loop stores each dimension's active flag and description. The second loop matches
    ''' the cell text of gvRow against the fixed labels "Dimension 1" to "Dimension 5", assuming
    ''' cell i belongs to gv.Columns(i).
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim clsDal As New BasePage
        Dim sQuery As String = ""
        Dim mRet As New DataTable
        Dim mDim1 As String = ""
        Dim mDim2 As String = ""
        Dim mDim3 As String = ""
        Dim mDim4 As String = ""
        Dim mDim5 As String = ""
        Dim mDimDesc1 As String = ""
        Dim mDimDesc2 As String = ""
        Dim mDimDesc3 As String = ""
        Dim mDimDesc4 As String = ""
        Dim mDimDesc5 As String = ""
        sQuery = "Select dimName, " & _
                "      ifnull(dimActive,0) as dimActive, " & _
                "      ifnull(DimDesc,'') as DimDesc " & _
                "From dimension " & _
                "Order by dimcode "
        ' A dimension with no row keeps "" as its flag, so its column is hidden. If two rows share
        ' a name, the later one in dimcode order wins.
        mRet = clsDal.GetSQLQuery(sQuery, Session("dbName"))
        For Each r In mRet.Rows
            Select Case r("dimName")
                Case "Dimension 1"
                    ' ifnull(dimActive,0) keeps the value non-null, and assigning it to a String
                    ' turns a numeric 1 into "1", which is what the checks below compare against.
                    mDim1 = r("dimActive")
                    mDimDesc1 = r("DimDesc")
                Case "Dimension 2"
                    mDim2 = r("dimActive")
                    mDimDesc2 = r("DimDesc")
                Case "Dimension 3"
                    mDim3 = r("dimActive")
                    mDimDesc3 = r("DimDesc")
                Case "Dimension 4"
                    mDim4 = r("dimActive")
                    mDimDesc4 = r("DimDesc")
                Case "Dimension 5"
                    mDim5 = r("dimActive")
                    mDimDesc5 = r("DimDesc")
            End Select
        Next
        'rename the header of the Grid
        Dim index As Integer = 0
        ' Example: if "Dimension 3" is inactive and its header cell is the eighth one (index 7),
        ' gv.Columns(7) is hidden. An active dimension's cell takes its description, so a later
        ' call on the same row no longer matches it.
        For Each gvCol As DataControlFieldCell In gvRow.Cells
            Select Case gvCol.Text
                Case "Dimension 1"
                    If mDim1 = "1" Then
                        gvCol.Text = mDimDesc1
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 2"
                    If mDim2 = "1" Then
                        gvCol.Text = mDimDesc2
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 3"
                    If mDim3 = "1" Then
                        gvCol.Text = mDimDesc3
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 4"
                    If mDim4 = "1" Then
                        gvCol.Text = mDimDesc4
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 5"
                    If mDim5 = "1" Then
                        gvCol.Text = mDimDesc5
                    Else
                        gv.Columns(index).Visible = False
                    End If
            End Select
            ' The index advances for every cell, matched or not, so it stays aligned with the
            ' column positions.
            index = index + 1
        Next
    End Sub

    ''' <summary>
    ''' Searches sales items (salesItem = 1) whose name contains the trimmed text or whose code
    ''' equals it exactly. It returns at most 20 rows sorted by name.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim mRet As New DataTable
        Dim clsDal As New BasePage
        Dim sQuery As String = ""
        Dim sQueryItemParam As String = ""
        ' Backslashes in the LIKE term are doubled before EscapeSql doubles them again. A typed
        ' "a\b" becomes "a\\\\b" in the SQL text, so after string parsing LIKE still sees an
        ' escaped, literal backslash. The exact-code comparison is doubled only once.
        sQuery = "select itmnme, " & _
                "       itmcode " & _
                "From Item i " & _
                "where (itmnme like '%" & EscapeSql(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                "        or itmcode = '" & EscapeSql(Trim(txtSearchItem.Text)) & "') " & _
                "   and ( (i.salesItem = 1) ) " & sQueryItemParam & _
                "Order by itmnme Limit 20 "
        mRet = clsDal.GetSQLQuery(sQuery, Session("dbName"))
        gvItemList.DataSource = mRet
        gvItemList.DataBind()

        ' Calls the client-side ShowSearchItem when the page loads after this postback, so the new
        ' results appear in the popup.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        Dim mItemCode As String
        ' The checkbox sits in cell 0 and the item code in cell 1 of each result row.
        For Each r In gvItemList.Rows
            Dim chk As CheckBox
            chk = TryCast(r.Cells(0).FindControl("chkRow"), CheckBox)
            ' The bound cell text is HTML-encoded, so it is decoded to get the raw item code, e.g.
            ' "A&amp;B" back to "A&B".
            mItemCode = HttpUtility.HtmlDecode(r.Cells(1).Text)
            If chk.Checked = True Then
                AddItem(mItemCode)
            End If
        Next
        ' Clearing the search box and calling SaveSession must happen before the redirect.
        ' Response.Redirect ends the current response, and the next GET rebuilds the page from the
        ' saved session.
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Called once for each checked row by btnSelect_Click, with the HTML-decoded item code.
    ''' </summary>
    Public Sub AddItem(ByVal itemCode As String)
        Dim mRet As New DataTable
        Dim dal As New BasePage
        Dim sQuery As String = ""
    End Sub

    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim sQuery As String = ""
        Dim clsDal As New BasePage
        ' An empty list is rejected with a message and nothing is written.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' The code is read from the raw cell text and is used only in messages. Single
                ' quotes are stripped before display.
                Dim mItemCode As String = row.Cells(1).Text
                Dim txtQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim lblLineID As Label = TryCast(row.Cells(0).FindControl("lblLineID"), Label)
                Dim cboGvWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim cboTransTypeRow As DropDownList = TryCast(row.Cells(0).FindControl("cboTransTypeRow"), DropDownList)

                ' Rows are checked and written one at a time. On the first invalid quantity or
                ' price the handler returns. Earlier rows are already updated, and PopulateItems
                ' and the locking below are skipped, so the grid stays editable.
                If Not IsNumeric(txtQty.Text) Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemCode, "'", ""), "Invalid quantity")
                    Return
                End If

                If Not IsNumeric(txtUnitPrice.Text) Then
                    ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(mItemCode, "'", ""), "Invalid unit price")
                    Return
                End If

                ' IsNumeric and CDbl both accept group separators, so a value shown as "1,234.5"
                ' is stored as 1234.5. Each row is matched by the line ID held in lblLineID.
                sQuery = "Update receiptfromproductionl set " & _
                         "  qty = '" & CDbl(txtQty.Text) & "', " & _
                         "   transType = '" & EscapeSql(cboTransTypeRow.SelectedValue) & "', " & _
                         "   unitPrice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                         "   wrhse = '" & Trim(EscapeSql(cboGvWarehouse.SelectedValue)) & "', " & _
                         "   ocrCode = '" & Trim(EscapeSql(txtOcrCode.Text)) & "', " & _
                         "  ocrCode2 = '" & Trim(EscapeSql(txtOcrCode2.Text)) & "', " & _
                         "  ocrCode3 = '" & Trim(EscapeSql(txtOcrCode3.Text)) & "', " & _
                         "  ocrCode4 = '" & Trim(EscapeSql(txtOcrCode4.Text)) & "', " & _
                         "  ocrCode5 = '" & Trim(EscapeSql(txtOcrCode5.Text)) & "' " & _
                         "where lID = '" & EscapeSql(lblLineID.Text) & "' "
                clsDal.RunSQL(sQuery, Session("dbName"))
            End If
        Next
        ' The grid is rebound from the database before being locked, so the disabling applies to
        ' the freshly bound rows.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub

    ''' <summary>
    ''' Unlocks the grid. Edit and Apply are always enabled opposite to each other.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
    End Sub

    ''' <summary>
    ''' Controls are looked up by ID in cell 0 of every row, so this must run after gvList is bound.
    ''' Enabled and CssClass ("gvTextEdit" or "gvText") follow mEnable together.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each mCol In gvList.Rows
            Dim txtQty As TextBox = TryCast(mCol.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim lblItemQty As Label = TryCast(mCol.Cells(0).FindControl("lblItemQty"), Label)
            Dim txtUnitPrice As TextBox = TryCast(mCol.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim lblUnitPrice As Label = TryCast(mCol.Cells(0).FindControl("lblUnitPrice"), Label)
            Dim lblLineID As Label = TryCast(mCol.Cells(0).FindControl("lblLineID"), Label)

            Dim cboGvWarehouse As DropDownList = TryCast(mCol.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim txtOcrCode As TextBox = TryCast(mCol.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = TryCast(mCol.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = TryCast(mCol.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = TryCast(mCol.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = TryCast(mCol.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim cboTransTypeRow As DropDownList = TryCast(mCol.Cells(0).FindControl("cboTransTypeRow"), DropDownList)

            txtQty.Enabled = mEnable
            lblItemQty.Enabled = mEnable
            txtUnitPrice.Enabled = mEnable
            lblUnitPrice.Enabled = mEnable
            cboGvWarehouse.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            cboTransTypeRow.Enabled = mEnable
            If mEnable = True Then
                ' Entering edit mode reformats the numbers with group separators and up to six
                ' decimals. For example, 1234.5 shows as "1,234.5" and 2.0 as "2". This requires
                ' the current text to be numeric for CDbl.
                txtQty.Text = String.Format("{0:###,##0.######}", CDbl(txtQty.Text))
                txtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(txtUnitPrice.Text))
                txtQty.CssClass = "gvTextEdit"
                txtUnitPrice.CssClass = "gvTextEdit"
                cboGvWarehouse.CssClass = "gvTextEdit"
                txtOcrCode.CssClass = "gvTextEdit"
                txtOcrCode2.CssClass = "gvTextEdit"
                txtOcrCode3.CssClass = "gvTextEdit"
                txtOcrCode4.CssClass = "gvTextEdit"
                txtOcrCode5.CssClass = "gvTextEdit"
                cboTransTypeRow.CssClass = "gvTextEdit"
            Else
                txtQty.CssClass = "gvText"
                txtUnitPrice.CssClass = "gvText"
                cboGvWarehouse.CssClass = "gvText"
                txtOcrCode.CssClass = "gvText"
                txtOcrCode2.CssClass = "gvText"
                txtOcrCode3.CssClass = "gvText"
                txtOcrCode4.CssClass = "gvText"
                txtOcrCode5.CssClass = "gvText"
                cboTransTypeRow.CssClass = "gvText"
            End If
        Next
        ' Column 9 is shown only while the grid is editable.
        gvList.Columns(9).Visible = mEnable
    End Sub

    ''' <summary>
    ''' Doubles backslashes and then single quotes for use inside a quoted SQL literal. For example,
    ''' O'Neil\x becomes O''Neil\\x.
    ''' </summary>
    Private Function EscapeSql(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

End Class
