' Handles the line-item grid of the goods receipt page: adding items from a search selection or by
' barcode, picking cost-center dimension codes through a popup search, locking or unlocking line
' editing, and building the print-layout menu. Items chosen in btnSelect_Click or
' btnAddItemBySerial_Click go through AddItem, which inserts one line row per item. The handler
' then calls SaveSession and redirects to the same URL so the page reloads its lines. The
' dimension search and its selection handler pass the target line index between them by echoing
' txtRow into every result row. Every query runs against the database named in Session("dbName").
Imports QCore
Imports VBDBHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each row must contain the eight fixed text boxes and one control per user-defined line
    ''' field, because the FindControl results are used without a null check. Besides Enabled, the
    ''' flag switches those fields' CSS class between gvTextEdit and gvText, shows the delete column
    ''' and enables the barcode inputs; column 8 stays hidden either way.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each row In gvList.Rows
            Dim mTextItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim mTextUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim mTextGlAcct As TextBox = TryCast(row.Cells(0).FindControl("txtGlAccount"), TextBox)
            Dim mTextOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim mTextOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim mTextOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim mTextOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim mTextOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
            mTextGlAcct.Enabled = mEnable
            mTextUnitPrice.Enabled = mEnable
            mTextItemQty.Enabled = mEnable
            mTextOcrCode.Enabled = mEnable
            mTextOcrCode2.Enabled = mEnable
            mTextOcrCode3.Enabled = mEnable
            mTextOcrCode4.Enabled = mEnable
            mTextOcrCode5.Enabled = mEnable
            Dim dtLineUDF As New DataTable
            ' For user-defined line fields, validation type N maps to a text box named txtU_ plus
            ' the aliasID, and V to a drop-down named cboU_ plus the aliasID. Fields of any other
            ' type are left untouched.
            dtLineUDF = CustomFields(g_TableNameLine)
            For Each dr In dtLineUDF.Rows
                Select Case dr("validationType")
                    Case "N"
                        Dim mTextU As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                        mTextU.Enabled = mEnable
                    Case "V"
                        Dim mComboU As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                        mComboU.Enabled = mEnable
                End Select

            Next
            If mEnable Then
                For Each dr In dtLineUDF.Rows
                    Select Case dr("validationType")
                        Case "N"
                            Dim mTextU As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                            mTextU.CssClass = "gvTextEdit"
                        Case "V"
                            Dim mComboU As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                            mComboU.CssClass = "gvTextEdit"
                    End Select

                Next
            Else
                For Each dr In dtLineUDF.Rows
                    Select Case dr("validationType")
                        Case "N"
                            Dim mTextU As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                            mTextU.CssClass = "gvText"
                        Case "V"
                            Dim mComboU As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                            mComboU.CssClass = "gvText"
                    End Select

                Next
            End If

        Next
        ' These column indexes are positional, so reordering gvList columns in markup changes
        ' which columns are shown or hidden.
        gvList.Columns(7).Visible = mEnable 'Delete
        gvList.Columns(8).Visible = False 'Column UserFields
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable

    End Sub

    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim d As New BasePage
        Dim mSQL As String = ""

        ' txtRow is embedded as a constant iRow column so each result row carries the index of the
        ' gvList line that opened the search, and OnSelectedDimensionIndexChanged reads it back.
        ' Backslashes are doubled before SqlSafe doubles them again: input a\b becomes a\\\\b in
        ' the SQL text, the string literal reads that as a\\b, and LIKE then matches a single
        ' literal backslash. Codes match by prefix and names by substring, only within the chosen
        ' dimension.
        mSQL = "select prcCode as prcCode, " & _
             "       prcName, " & _
             "       dimcode, " & _
             "        '" & SqlSafe(txtRow.Text) & "' as iRow " & _
             " From costcenter " & _
             " where (prcCode like '" & SqlSafe(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " & _
             "   or prcName like '%" & SqlSafe(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " & _
             "   and dimcode='" & SqlSafe(txtDimCode.Text) & "'" & _
             " Order by prcName "


        dt = d.GetSQLQuery(mSQL, Session("dbName"))
        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Reopens the client-side popup after the postback so the results stay visible.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchDimension();", True)

    End Sub
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged


        'Get the currently selected row using the SelectedRow property.
        Dim row As GridViewRow = gvDimensionList.SelectedRow
        Dim mPrcCode As String
        Dim mGetDimCode As Label
        Dim mGetDimRow As Label
        Dim mDimCode As String

        ' Cell 0 holds the bound cost-center code, and cell 2 holds the labels with the dimension
        ' number and the target line index from the search query.
        mPrcCode = row.Cells(0).Text 'prcCode

        mGetDimCode = TryCast(row.Cells(2).FindControl("lblGvDimcoded"), Label)
        mGetDimRow = TryCast(row.Cells(2).FindControl("lblGvRow"), Label)

        ' The label text converts implicitly to a row index; a value outside gvList.Rows throws.
        Dim mRow As GridViewRow = gvList.Rows(mGetDimRow.Text)

        Dim mTextOcrCode As TextBox = TryCast(mRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim mTextOcrCode2 As TextBox = TryCast(mRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim mTextOcrCode3 As TextBox = TryCast(mRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim mTextOcrCode4 As TextBox = TryCast(mRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim mTextOcrCode5 As TextBox = TryCast(mRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        mDimCode = mGetDimCode.Text

        ' The dimension number picks which OcrCode box receives the code. For example, dimcode 3
        ' writes into txtOcrCode3. Any value outside 1 to 5 changes no box, but the popup still
        ' closes.
        Select Case mDimCode
            Case 1
                mTextOcrCode.Text = mPrcCode
            Case 2
                mTextOcrCode2.Text = mPrcCode
            Case 3
                mTextOcrCode3.Text = mPrcCode
            Case 4
                mTextOcrCode4.Text = mPrcCode
            Case 5
                mTextOcrCode5.Text = mPrcCode
        End Select
        ' Empties and hides the results so they are not rendered again on later postbacks.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchDimension();", True)

    End Sub
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click

        For Each mGridView In gvItemList.Rows
            Dim mChk As CheckBox = TryCast(mGridView.Cells(0).FindControl("chkRow"), CheckBox)
            ' Cell text is HTML-encoded when rendered, so it is decoded to get the raw code. For
            ' example A&amp;B becomes A&B.
            Dim mItmcode As String = System.Web.HttpUtility.HtmlDecode(mGridView.Cells(1).Text)

            ' Only checked rows are added, one AddItem insert per item, in grid order.
            If mChk.Checked = True Then
                AddItem(mItmcode)
            End If
        Next

        txtSearchItem.Text = "" 'search item on Line Item

        ' SaveSession runs before the redirect so page state survives the fresh request. The
        ' redirect ends this response, and the reloaded page rebuilds its grid from the inserted
        ' rows.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub
    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim mSQL As String = ""
        Dim d As New BasePage
        Dim dt As New DataTable
        ' Only an active inventory item with exactly this barcode qualifies. If several items
        ' share the barcode, the one added earliest wins. When nothing matches, no line is added,
        ' but the page still reloads.
        mSQL = "Select itmcode From Item " & _
           "where barcode = '" & SqlSafe(Trim(txtItemSerialNo.Text)) & "' " & _
           "  and isactive =1 " & _
           "  and invntlItem = 1 " & _
           "Order by dtadded " & _
           "Limit 1"
        dt = d.GetSQLQuery(mSQL, Session("dbName"))

        For Each dr In dt.Rows
            AddItem(dr("itmcode"))
            Exit For
        Next

        txtSearchItem.Text = "" 'search item on Line Item

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub
    ''' <summary>
    ''' Looks up the item's name, inventory unit and the GL account of the receipt type chosen in
    ''' cboType, then inserts one line row. If the item code matches nothing, the read loop never
    ''' runs and the row is inserted with the given code and empty name, unit and account.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim mSQL As String = ""
        Dim b As New BasePage
        Dim dt As New DataTable
        Dim n_UnitPrice As Double = 0.0
        Dim s_itmnme As String = ""
        Dim s_itmsgrpcod As String = ""
        Dim s_InvUoMCode As String = ""
        Dim s_glAccount As String = ""
        mSQL = "SELECT ifnull(i.unitprice,0) as unitprice, " & _
               "       ifnull(i.itmnme,'') as itmnme, " & _
               "       ifnull(i.inventoryUoM,'') as inventoryUoM, " & _
               "        ifnull(i.itmsgrpcod,'') as itmsgrpcod, " & _
               "       ifnull((select glaccount from goodsReceipttype where typeCode = '" & SqlSafe(cboType.SelectedValue) & "'),'') as glAccount" & _
               " FROM ITEM i " & _
               "Where i.itmcode = '" & SqlSafe(mItemcode) & "'"

        dt = b.GetSQLQuery(mSQL, Session("dbName"))

        For Each dr In dt.Rows
            n_UnitPrice = dr("unitprice")
            s_itmnme = dr("itmnme")
            s_itmsgrpcod = dr("itmsgrpcod")
            s_InvUoMCode = dr("inventoryUoM")
            s_glAccount = dr("glAccount")
        Next

        ' The row gets an empty transno and is tied to the session's branch and user codes.
        ' Quantity starts at 1 and unit price at 0, and both warehouse columns take
        ' cboToWarehouse.
        mSQL = "Insert Into gReceiptl ( " & _
                    "transno, " & _
                    " brcode, " & _
                    " usercd, " & _
                    " itemcd, " & _
                    " itemnm, " & _
                    " UoMCode, " & _
                    " qty, " & _
                    " unitPrice, " & _
                    " lnstatus, " & _
                    " wrhse, " & _
                    " toWarehouse, " & _
                    " glAccount, " & _
                    " dtAdded " & _
                    " ) " & _
               "Values (  " & _
                    "'', " & _
                    " '" & SqlSafe(Session("brcode")) & "', " & _
                    " '" & SqlSafe(Session("usercd")) & "', " & _
                    " '" & SqlSafe(Trim(mItemcode)) & "', " & _
                    " '" & SqlSafe(Trim(s_itmnme)) & "', " & _
                    " '" & SqlSafe(Trim(s_InvUoMCode)) & "', " & _
                    " '" & 1.0 & "', " & _
                    " '" & 0.0 & "', " & _
                    " '', " & _
                    " '" & SqlSafe(cboToWarehouse.SelectedValue) & "', " & _
                    " '" & SqlSafe(cboToWarehouse.SelectedValue) & "', " & _
                    " '" & SqlSafe(s_glAccount) & "', " & _
                    " now() " & _
                    " ) "

        b.RunSQL(mSQL, Session("dbName"))


    End Sub
    ''' <summary>
    ''' Doubles backslashes and single quotes so both stay literal inside a single-quoted SQL
    ''' string. For example, it's\x becomes it''s\\x.
    ''' </summary>
    Private Function SqlSafe(ByVal mValue As String) As String
        Return Replace(Replace(mValue, "\", "\\"), "'", "''")
    End Function
    ''' <summary>
    ''' Rebuilds the ulPrint menu from the active report layouts of module 32 with document type I.
    ''' Each entry opens PrintReportForm in a new window, passing the module, the layout ID and
    ''' Session("transNo") in the query string. Clearing the list first keeps repeated calls from
    ''' stacking duplicate entries.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim d As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""
        Dim js As String = ""
        ulPrint.Controls.Clear()

        mSQL = "SELECT layoutID, " & _
               "        layoutName " & _
               "FROM RPTLOUT " & _
               "Where isActive=1 " & _
               "     and moduleID = '" & 32 & "' " & _
               "     and docType = 'I' "

        dt = d.GetSQLQuery(mSQL, Session("dbName"))


        For Each dr In dt.Rows

            js = "<li style='padding-6'>" & _
                 "        <a class='dropdown-item' href='#' onclick='window.open(" & Chr(34) & "../Reports/PrintReportForm.aspx?m=" & 32 & "&l=" & dr("layoutID") & "&t=" & Session("transNo") & Chr(34) & "); return false;'>  " & _
                      "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " & _
                      "       </a> " & _
                      "       <div class='dropdown-divider'></div>  " & _
                      " </li> "

            ulPrint.Controls.Add(New LiteralControl(js))

        Next
    End Sub
    ''' <summary>
    ''' Creates the header and line user-defined field controls during Init, so these dynamic
    ''' controls exist before view state and posted values are loaded. This is skipped when the
    ''' session holds no database name, because Trim turns a missing value into an empty string.
    ''' </summary>
    Sub pnlUDF_Init(ByVal sender As Object, ByVal e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub


End Class
