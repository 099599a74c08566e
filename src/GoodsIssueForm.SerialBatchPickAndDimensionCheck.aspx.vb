' Handles serial/batch picking for one goods issue line and checks the line's dimensions.
' PopulateSerialAndBatches fills the popup grid gvSerial, either from live stock in OSRI or from
' saved pick rows in serialtrans. btnAddSerialNoPop_Click validates the checked rows against the
' remaining and required quantities, then rewrites the current user's unsaved picks for that line.
' Those unsaved rows, with transNo empty, are what the stock query subtracts for other lines.
' OnRowDataBound sets up the editors for user-defined fields and the column visibility on gvList,
' and ValidateDimension reports the first required dimension left blank. SQL is built as text,
' with string values passed through SqlText.
Imports System.Web.Services
Imports System.Web.UI
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient



Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

#Region "Get Serial based on ItemCode"

    ''' <summary>
    ''' Turns any value into text escaped for use inside a single-quoted MySQL literal. Nothing
    ''' becomes an empty string, so callers can wrap values without null checks. It escapes only,
    ''' and callers still supply the surrounding quotes.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(If(value Is Nothing, "", CStr(value)))
    End Function

    ''' <summary>
    ''' Fills the serial/batch popup grid for one item line and marks rows that already carry a
    ''' pick. A blank mTransNo means the document is unsaved, so stock is read live and the grid is
    ''' editable. Otherwise only the picks saved under that transNo are shown, read-only. lineID
    ''' ties picks to the line, and mManageItemBy decides whether quantities are fixed at 1.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy, ByVal lineID) '8/14/2018 g_TableNameLine to lineID

        Dim objData As New DataTable
        Dim objDB As New BasePage
        Dim vSql As String = ""

        Dim extraCondSearch = ""
        ' The optional search box narrows both queries to serial numbers containing the typed
        ' text. Backslashes are doubled for the LIKE pattern before the text is escaped.
        If txtSearch.Text <> "" Then
            extraCondSearch = "AND serialNo LIKE '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' "
        Else
            extraCondSearch = ""
        End If

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' In the unsaved case, only OSRI rows in the chosen source warehouse with status '0' and
        ' positive stock are listed, oldest expiry first, then by date added.
        If Trim(mTransNo) = "" Then
            ' remqty subtracts every unsaved GI pick for the serial on other lines. qty is this
            ' line's current pick. For example, stock 10 with 3 held here and 2 on another line
            ' shows remqty 8 and qty 3.
            vSql = "select serialNo, " _
                                & "/*ifnull(attribute,'') as attribute, */" _
                                & "       date_format(expirationdate,'%m/%d/%Y') as expirationdate,  " _
                                & "      (ifNull(remqty, 0) - ifnull((Select sum(qty)                " _
                                & "                From serialtrans                 " _
                                & "                where itemCode = O.itemCode  " _
                                & "                  and serialNo = O.serialNo                   " _
                                & "                  and isActive = '1'                 " _
                                & "                  and fromModule = 'GI' " _
                                & "                  and transNo = ''" _
                                & "                  and lid <> '" & SqlText(lineID) & "' " _
                                & "               ),0)) as remqty, " _
                                & "       ifNull((Select sum(qty)  " _
                                & "                From serialtrans   " _
                                & "                where lid = '" & SqlText(lineID) & "' " _
                                & "                  and itemCode = O.itemCode " _
                                & "                  and serialNo = O.serialNo " _
                                & "                  and isActive = '1' " _
                                & "                  and fromModule = 'GI' " _
                                & "                  and transNo = '' " _
                                & "              ), 0) as qty " _
                      & "From OSRI O " _
                      & "where itemcode = '" & SqlText(mItemCode) & "'  " _
                      & "  and `warehousecode` = '" & SqlText(cboFromWarehouse.SelectedValue) & "' " _
                      & "  and `status` = '0' " _
                      & "  and  ifNull(remqty, 0) > 0 " & extraCondSearch & "" _
                      & "Order by expirationdate, dtAdded"

            ' Unsaved documents allow picking, so the save button and grid are enabled. The saved
            ' branch turns both off, so stored picks cannot be changed from this popup.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else

            ' For a saved document, remqty and qty come straight from the stored pick rows rather
            ' than being recalculated from current stock.
            vSql = "select serialNo,  " _
                      & "       date_format(expirationdate,'%m/%d/%Y') as expirationdate,  " _
                      & "       ifNull(remqty, 0) as remqty, " _
                      & "       /*ifnull(attribute,'') as attribure, */ " _
                      & "       ifNull(qty, 0) as qty " _
                      & "From serialtrans  " _
                      & "where LID = '" & SqlText(lineID) & "' " _
                      & "   and isActive = '1' " _
                      & "   and fromModule = 'GI' " _
                      & "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " & extraCondSearch & "" _
                      & "Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        objData = objDB.GetSQLQuery(vSql, (Session("dbName")))

        gvSerial.DataSource = objData

        gvSerial.DataBind()

        Dim totSelected As Double = 0.0

        ' Rows whose bound quantity is above zero start checked, and their quantities are added to
        ' the total shown. For example, picks of 2 and 3 give 5.000000. The txtSelected text must
        ' convert with CDbl.
        For Each saRow As GridViewRow In gvSerial.Rows

            If saRow.RowType = DataControlRowType.DataRow Then

                Dim selQty As String = CType(saRow.Cells(4).FindControl("txtSelected"), TextBox).Text
                If CDbl(selQty) > 0.0 Then
                    Dim chkRow As CheckBox = CType(saRow.Cells(0).FindControl("chkRow"), CheckBox)
                    chkRow.Checked = True
                    totSelected = totSelected + CDbl(selQty)
                End If

                Dim txtqty As TextBox = CType(saRow.Cells(4).FindControl("txtSelected"), TextBox)
                ' For serial-managed items, every row's box is forced to a fixed 1 after the total
                ' was taken, so the checkbox alone decides the pick. Batch items keep an editable
                ' quantity. The comparison ignores case, and any other value leaves the box as
                ' bound.
                Select Case UCase(mManageItemBy)
                    Case "SERIAL"
                        txtqty.Enabled = False
                        txtqty.Text = "1"
                    Case "BATCH"
                        txtqty.Enabled = True
                End Select
            End If
        Next
        lblTotalSelected.Text = FormatNumber(totSelected, 6)

    End Sub

    ''' <summary>
    ''' Paging handler for the item search grid. It re-runs the search with the trimmed search text
    ''' for the new page, then registers a script that reopens the search popup after the postback.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvItemList.PageIndex = e.NewPageIndex

        PopulateSearchItem(Trim(txtSearchItem.Text))


        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Saves the checked serial/batch rows as the current user's unsaved picks for the line. All
    ''' validation runs in the first pass before anything is written, so a rejected entry leaves the
    ''' earlier picks as they were. Each rejection sets a message, reopens the popup and stops.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddSerialNoPop.Click

        '## validate the entries
        Dim totSelected As Double = 0.0
        For Each saRow As GridViewRow In gvSerial.Rows
            If saRow.RowType = DataControlRowType.DataRow Then

                Dim chkRow As CheckBox = CType(saRow.Cells(0).FindControl("chkRow"), CheckBox)

                If chkRow.Checked = True Then

                    Dim mSerialNo = saRow.Cells(1).Text
                    Dim mRemainingQty = saRow.Cells(3).Text
                    Dim mSelectedQty = CType(saRow.Cells(4).FindControl("txtSelected"), TextBox).Text
                    If Not IsNumeric(mSelectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialNo
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' Cell 3 holds the remaining qty as displayed, so a row cannot pick more than
                    ' it shows. For example, remaining 8 allows any pick up to 8.
                    If CDbl(mSelectedQty) > CDbl(mRemainingQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    totSelected = totSelected + CDbl(mSelectedQty)

                End If
            End If
        Next
        lblTotalSelected.Text = FormatNumber(totSelected, 6)

        ' The total must equal the required qty. For example, 2.5 + 2.5 passes for 5, and 4 is
        ' refused. Both sides are rounded to the 6 decimals shown before they are compared.
        totSelected = Math.Round(totSelected, 6)
        If totSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf totSelected > Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf totSelected <> Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim objData As New DataTable
        Dim objDB As New BasePage
        Dim vSql As String = ""


        '## Delete all serial items for this document if any
        '## 01-26-2017 ver 2
        vSql = "Delete From serialtrans  " _
                  & "Where itemcode = '" & SqlText(txtItemCodePop.Text) & "' " _
                  & "  and lid = '" & SqlText(txtItemLineID.Text) & "' " _
                  & "  and addedByUser = '" & SqlText(Session("usercd")) & "' " _
                  & "  and isActive = '1' " _
                  & "  and fromModule = 'GI' " _
                  & "  and transNo = '' " _
                  & ""
        ' Deleting first makes a save replace the user's earlier unsaved picks for this item and
        ' line instead of adding to them. Picks by other users on the same line are kept because
        ' the delete filters on addedByUser.
        objDB.RunSQL(vSql, (Session("dbName")))


        '## Add the checked items into serialtrans table
        For Each saRow As GridViewRow In gvSerial.Rows

            If saRow.RowType = DataControlRowType.DataRow Then

                Dim chkRow As CheckBox = CType(saRow.Cells(0).FindControl("chkRow"), CheckBox)

                If chkRow.Checked = True Then

                    Dim mSerialno = saRow.Cells(1).Text
                    ' An expiry cell that does not parse as a date, such as an empty one, is
                    ' stored as SQL null.
                    Dim mExpiration As Date? = If(IsDate(saRow.Cells(2).Text), CType(saRow.Cells(2).Text, Date?), Nothing)   '12-9-2016
                    Dim mRemainingQty = saRow.Cells(3).Text
                    Dim mSelectedQty = CType(saRow.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' remQty stores what is left after this pick. For example, remaining 8 with 3
                    ' selected stores 5.
                    mRemainingQty = CDbl(mRemainingQty) - CDbl(mSelectedQty)

                    ' Each row is tagged 'GI', marked active '1' and stamped with the current
                    ' user, and it takes its transNo from the session. Quantities are written as
                    ' CDbl values rather than through SqlText.
                    vSql = "Insert Into serialtrans " _
                              & "(  " _
                              & "  fromModule, " _
                              & "  transNo, " _
                              & "  itemCode, " _
                              & "  serialNo, " _
                              & "  qty, " _
                              & "  lid, " _
                              & "  remQty, " _
                              & "  expirationdate, " _
                              & "  isActive, " _
                              & "  addedByUser, " _
                              & "  dtAdded " _
                              & ") " _
                              & "Values " _
                              & " ( " _
                              & "  'GI', " _
                              & "  '" & SqlText(Trim(Session("transNo"))) & "', " _
                              & "  '" & SqlText(Trim(txtItemCodePop.Text)) & "', " _
                              & "  '" & SqlText(Trim(mSerialno)) & "', " _
                              & "  '" & CDbl(mSelectedQty) & "', " _
                              & "  '" & SqlText(txtItemLineID.Text) & "', " _
                              & "  '" & CDbl(mRemainingQty) & "', " _
                              & "   " & IIf(Not IsNothing(mExpiration), "'" & Format(mExpiration, "yyyy-MM-dd") & "'", "null") & ", " _
                              & "   '1', " _
                              & "   '" & SqlText(Trim(Session("usercd"))) & "', " _
                              & "   now() " _
                              & ")"
                    objDB.RunSQL(vSql, (Session("dbName")))

                End If
            End If
        Next


    End Sub

    Protected Sub EditRecord(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Prepares each gvList data row by filling the editors for user-defined line fields from the
    ''' bound row's U_ columns, then showing or hiding the price/GL columns. The header row goes
    ''' through ShowAndHideDimension instead.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim objData As New DataTable
        Dim objDB As New BasePage
        Dim vSql As String = ""


        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim tblCustomFields As New DataTable
            tblCustomFields = Nothing
            tblCustomFields = CustomFields(g_TableNameLine)
            ' validationType 'N' uses a free text box named txtU_ plus the alias, and 'V' uses a
            ' drop-down named cboU_ plus the alias. Other types are left untouched.
            For Each dr In tblCustomFields.Rows
                Select Case dr("validationType")
                    Case "N"

                        Dim txtBox As TextBox = CType(e.Row.FindControl("txtU_" & dr("aliasID")), TextBox)
                        txtBox.Text = CType(e.Row.DataItem(), DataRowView).Row.Item("U_" & dr("aliasID")).ToString
                        txtBox.CssClass = "gvTextEdit"
                        ' datatype picks the editor: A gives a single line, T gives multiple
                        ' lines, N gives a number input, and D gives a date or time input
                        ' according to structuretype, with date as the fallback.
                        Select Case dr("datatype")
                            Case "A"
                                txtBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtBox.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr("structuretype")
                                    Case "D"
                                        txtBox.Attributes.Add("type", "date")
                                    Case "T"
                                        txtBox.Attributes.Add("type", "time")
                                    Case Else
                                        txtBox.Attributes.Add("type", "date")
                                End Select
                        End Select

                    Case "V"

                        Dim cboBox As DropDownList = CType(e.Row.FindControl("cboU_" & dr("aliasID")), DropDownList)
                        ' The list is filled before the stored value is selected, because a value
                        ' can only be selected once it is among the items.
                        PopulateDropDownUDF(cboBox, dr("tableID"), dr("FieldID"))
                        cboBox.SelectedValue = CType(e.Row.DataItem(), DataRowView).Row.Item("U_" & dr("aliasID")).ToString
                        cboBox.CssClass = "gvTextEdit"

                End Select


            Next

            ' Only the exact setting 'N' hides columns 5 and 6. Any other value, including none,
            ' shows them.
            If Session("Q_GoodsIssueShowPriceGlaccount") = "N" Then
                gvList.Columns(5).Visible = False
                gvList.Columns(6).Visible = False
            Else
                gvList.Columns(5).Visible = True
                gvList.Columns(6).Visible = True
            End If

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub
    ''' <summary>
    ''' Returns False with a message naming the first required dimension left blank on gvRow, else
    ''' True. A dimension counts as required only when its dimension row has dimActive '1' and gv
    ''' has a column whose header text is exactly 'Dimension 1' to 'Dimension 5'. Columns are
    ''' checked in grid order.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean


        Dim objData As New DataTable
        Dim objDB As New BasePage
        Dim vSql As String = ""
        Dim IsActiveDim1 As String = ""
        Dim IsActiveDim2 As String = ""
        Dim IsActiveDim3 As String = ""
        Dim IsActiveDim4 As String = ""
        Dim IsActiveDim5 As String = ""
        Dim DimName1 As String = ""
        Dim DimName2 As String = ""
        Dim DimName3 As String = ""
        Dim DimName4 As String = ""
        Dim DimName5 As String = ""


        Dim txtDimcode1 As TextBox = CType(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtDimcode2 As TextBox = CType(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtDimcode3 As TextBox = CType(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtDimcode4 As TextBox = CType(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtDimcode5 As TextBox = CType(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        '### Dimensions
        vSql = "Select dimName, " _
                  & "      ifnull(dimActive,0) as dimActive, " _
                  & "      ifnull(DimDesc,'') as DimDesc " _
                  & "From dimension " _
                  & "Order by dimcode "
        objData = objDB.GetSQLQuery(vSql, (Session("dbName")))

        ' Names other than 'Dimension 1' to 'Dimension 5' are ignored. A dimension with no row
        ' keeps an empty flag, so it is never required, and a null dimActive reads as 0.
        For Each dr In objData.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    IsActiveDim1 = dr("dimActive")
                    DimName1 = dr("DimDesc")
                Case "Dimension 2"
                    IsActiveDim2 = dr("dimActive")
                    DimName2 = dr("DimDesc")
                Case "Dimension 3"
                    IsActiveDim3 = dr("dimActive")
                    DimName3 = dr("DimDesc")
                Case "Dimension 4"
                    IsActiveDim4 = dr("dimActive")
                    DimName4 = dr("DimDesc")
                Case "Dimension 5"
                    IsActiveDim5 = dr("dimActive")
                    DimName5 = dr("DimDesc")
            End Select
        Next

        ' Because of Exit For, the outer loop's body runs at most once and never reads saRow. It
        ' only gates the column scan, so a grid with no rows returns True with nothing checked.
        ' The text boxes checked always come from gvRow.
        For Each saRow As GridViewRow In gv.Rows

            '## find the last index of the gv Columns
            For cnt As Integer = 0 To gv.Columns.Count - 1

                ' For example, a column headed 'Dimension 2' with dimActive 1 and an empty
                ' txtOcrCode2 sets the message using that dimension's DimDesc and returns False.
                Dim myColName As String = gv.Columns(cnt).HeaderText

                Select Case myColName

                    Case "Dimension 1"
                        If IsActiveDim1 = "1" Then
                            If Trim(txtDimcode1.Text) = "" Then

                                mMessage = "Kindly choose an entry for " & DimName1 & "."
                                Return False
                            End If
                        End If

                    Case "Dimension 2"
                        If IsActiveDim2 = "1" Then
                            If Trim(txtDimcode2.Text) = "" Then

                                mMessage = "Kindly choose an entry for " & DimName2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If IsActiveDim3 = "1" Then
                            If Trim(txtDimcode3.Text) = "" Then

                                mMessage = "Kindly choose an entry for " & DimName3 & "."
                                Return False
                            End If
                        End If

                    Case "Dimension 4"
                        If IsActiveDim4 = "1" Then
                            If Trim(txtDimcode4.Text) = "" Then

                                mMessage = "Kindly choose an entry for " & DimName4 & "."
                                Return False
                            End If
                        End If

                    Case "Dimension 5"
                        If IsActiveDim5 = "1" Then
                            If Trim(txtDimcode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & DimName5 & "."
                                Return False
                            End If
                        End If

                End Select
            Next
            Exit For
        Next

        Return True
    End Function


#End Region

End Class
