' Sets up the editable controls of each line row as the lines grid binds, and checks that required
' dimension codes are filled in. OnRowDataBound runs once per row: data rows get their warehouse,
' tax code, withholding, VAT-inclusive, custom-field and unit-of-measure controls filled from
' queries run by BasePage.GetSQLQuery against the database named in Session("dbName"), and each
' control is then set to the value already stored in that row's labels or data item. The header
' row is passed to ShowAndHideDimension instead. ValidateDimension reads the dimension settings
' and reports, through its ByRef message, the first active dimension left blank on the given row.
' Each dropdown is rebuilt before a stored value is selected, because selecting a value that is
' not in the list fails.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Each call runs its own queries, so every data row costs several round trips to the database.
    ''' Rows whose quantity is below zero take a reduced setup, and all other data rows take the
    ''' full setup. The quantity text must convert with CDbl, or the call throws.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim Tbl As New DataTable
        Dim Base As New BasePage
        Dim mSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim txtItemQty As TextBox = DirectCast(e.Row.FindControl("txtItemQty"), TextBox)
            Dim cboGvWarehouse As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim cboGvTaxCode As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim cboGvUom As DropDownList = DirectCast(e.Row.FindControl("cboGvUom"), DropDownList)
            ' The item code is read from the rendered text of the second cell and is used only in
            ' the price lookup of the unit-of-measure query.
            Dim GVItemCode As String = e.Row.Cells(1).Text
            Dim lblUOM As Label = DirectCast(e.Row.FindControl("lblUOM"), Label)
            Dim txtUOM As TextBox = DirectCast(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = DirectCast(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnit As TextBox = DirectCast(e.Row.FindControl("txtItemsPerUnit"), TextBox)
            Dim cboGvWtax As DropDownList = DirectCast(e.Row.FindControl("cboGvWtax"), DropDownList)
            Dim lblGvWtax As Label = DirectCast(e.Row.FindControl("lblGvWtax"), Label)
            Dim cboVATInc As DropDownList = DirectCast(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATInc As Label = DirectCast(e.Row.FindControl("lblVATInc"), Label)

            'Freight Row
            If CDbl(txtItemQty.Text) < 0 Then
                ' Negative-quantity rows get no warehouse choice: the list holds one blank entry,
                ' which is selected and locked.
                cboGvWarehouse.Enabled = False
                cboGvWarehouse.Items.Add(New ListItem("", ""))
                cboGvWarehouse.Items.FindByValue("").Selected = True

                Dim TblTax As New DataTable
                ' The first select adds a blank code so a line can carry no tax. UNION merges it
                ' with the active groups of category 'I', and ORDER BY Code puts the blank first
                ' because an empty string sorts before any other code.
                mSQL = "(select '' as code)" _
                    & " Union" _
                    & " (select code from taxgroup where isactive=1 and category='I') Order by Code "
                TblTax = Base.GetSQLQuery(mSQL, Session("dbName"))
                cboGvTaxCode.DataSource = TblTax
                cboGvTaxCode.DataTextField = "code"
                cboGvTaxCode.DataValueField = "code"
                cboGvTaxCode.DataBind()
                Dim lblTaxCode As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' FindByValue returns Nothing unless the stored code is blank or an active input
                ' tax group, so a stored code missing from the list is added to it.
                If cboGvTaxCode.Items.FindByValue(lblTaxCode) Is Nothing Then cboGvTaxCode.Items.Add(New ListItem(lblTaxCode, lblTaxCode))
                cboGvTaxCode.Items.FindByValue(lblTaxCode).Selected = True

                ' Withholding and VAT-inclusive are fixed Yes/No lists that are rebuilt on every
                ' bind. The stored label text must be exactly Y or N, because SelectedValue
                ' rejects a value that is not in the list.
                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text
            Else

                Dim TblWarehouse As New DataTable
                ' Codes are upper-cased, and any warehouse whose name contains "variance" is left
                ' out. Main warehouses sort first, then the rest by code.
                mSQL = "select ucase(warehouseCode) as warehouseCode" _
                    & " from warehouse" _
                    & " where isactive=1   " _
                    & " and (not warehousename like '%variance%' )" _
                    & " Order by isMain desc, warehouseCode "
                TblWarehouse = Base.GetSQLQuery(mSQL, Session("dbName"))
                cboGvWarehouse.DataSource = TblWarehouse
                cboGvWarehouse.DataTextField = "warehouseCode"
                cboGvWarehouse.DataValueField = "warehouseCode"
                cboGvWarehouse.DataBind()

                TblWarehouse = Nothing
                ' The table variable is reused to hold the custom line-field definitions. Each
                ' definition row names a control in this row, txtU_ or cboU_ followed by its
                ' aliasID, and a column U_ followed by the same aliasID in the bound data item.
                ' Custom fields are only filled on rows with a quantity of zero or more.
                TblWarehouse = CustomFields(g_TableNameLine)
                For Each item In TblWarehouse.Rows
                    Select Case item("validationType")
                        Case "N"
                            Dim txtValue = DirectCast(e.Row.FindControl("txtU_" & item("aliasID")), TextBox)
                            ' The text box is filled from the bound DataRowView, so the line data
                            ' source must carry a column named U_ plus the alias.
                            txtValue.Text = (TryCast(e.Row.DataItem, DataRowView)).Row.Item("U_" & item("aliasID")).ToString()
                            txtValue.CssClass = "gvTextEdit"
                            Select Case item("datatype")
                                Case "A"
                                    txtValue.TextMode = TextBoxMode.SingleLine
                                Case "T"
                                    txtValue.TextMode = TextBoxMode.MultiLine
                                Case "N"
                                    ' Numeric and date/time fields keep a single-line box but set
                                    ' the HTML input type, so the browser offers a number, date or
                                    ' time entry. A date field whose structure type is neither D
                                    ' nor T falls back to date.
                                    txtValue.Attributes.Add("type", "number")
                                Case "D"
                                    Select Case item("structuretype")
                                        Case "D"
                                            txtValue.Attributes.Add("type", "date")
                                        Case "T"
                                            txtValue.Attributes.Add("type", "time")
                                        Case Else
                                            txtValue.Attributes.Add("type", "date")
                                    End Select
                            End Select
                        Case "V"
                            Dim txtValue = DirectCast(e.Row.FindControl("cboU_" & item("aliasID")), DropDownList)
                            ' List-validated fields get a dropdown filled by PopulateDropDownUDF
                            ' from the field's table and field IDs before the stored value is
                            ' selected. Validation types other than N and V leave their control
                            ' untouched.
                            Call PopulateDropDownUDF(txtValue, item("tableID"), item("FieldID"))
                            txtValue.SelectedValue = (TryCast(e.Row.DataItem, DataRowView)).Row.Item("U_" & item("aliasID")).ToString()
                            txtValue.CssClass = "gvTextEdit"
                    End Select
                Next

                ' The stored warehouse is upper-cased to match the upper-cased list. If it is
                ' inactive or a variance warehouse, it is missing from the list and is added
                ' first, so the selection finds it.
                Dim lblWrhse As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                If cboGvWarehouse.Items.FindByValue(lblWrhse) Is Nothing Then cboGvWarehouse.Items.Add(New ListItem(lblWrhse, lblWrhse))
                cboGvWarehouse.SelectedValue = lblWrhse


                ' The tax code, withholding and VAT-inclusive lists are built and selected the
                ' same way as in the negative-quantity branch.
                Dim TblTax As New DataTable
                mSQL = "(select '' as code)" _
                    & " Union" _
                    & " (select code from taxgroup where isactive=1 and category='I') Order by Code "
                TblTax = Base.GetSQLQuery(mSQL, Session("dbName"))
                cboGvTaxCode.DataSource = TblTax
                cboGvTaxCode.DataTextField = "code"
                cboGvTaxCode.DataValueField = "code"
                cboGvTaxCode.DataBind()
                Dim lblTaxCode As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                If cboGvTaxCode.Items.FindByValue(lblTaxCode) Is Nothing Then cboGvTaxCode.Items.Add(New ListItem(lblTaxCode, lblTaxCode))
                cboGvTaxCode.Items.FindByValue(lblTaxCode).Selected = True

                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

                ' A UoM label of "-1" means the unit is typed freely and the items-per-unit box
                ' stays editable. Any other value is treated as a ugp1 group entry whose units
                ' fill the dropdown, and items per unit is locked.
                If Trim(lblUOM.Text) = "-1" Then
                    txtUOM.Visible = True
                    cboGvUom.Visible = False
                    txtItemsPerUnit.Enabled = True
                Else
                    txtUOM.Visible = False
                    cboGvUom.Visible = True
                    txtItemsPerUnit.Enabled = False
                    'Get the Price and base qty from the uGp1
                    Dim TblUoM As New DataTable
                    ' The first select supplies a blank unit with baseQty 1 and price 0, and
                    ' sortGrp 0 puts it at the top. The group's units follow in ugp1.lineNum
                    ' order. Each unit's price is the vendor's price-list price for this branch
                    ' and item, and the outer ifnull gives 0 when the vendor or the price row is
                    ' not found. Every value placed in the SQL text goes through
                    ' MySqlHelper.EscapeString.
                    mSQL = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine)" _
                        & " Union" _
                        & " (SELECT UoMCode," _
                        & "         UoMName," _
                        & "         baseQty, " _
                        & "         ifnull((SELECT " _
                        & "                  ifnull(p.price,0) as price " _
                        & "               from Vendor c " _
                        & "               Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "' and p.itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(GVItemCode)) & "' " _
                        & "               Where c.code = '" & MySqlHelper.EscapeString(Convert.ToString(txtVendorCode.Text)) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " _
                        & "FROM ugp1  " _
                        & "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " _
                        & "where ugp1.ugpEntry = '" & MySqlHelper.EscapeString(Convert.ToString(lblUOM.Text)) & "' " _
                        & ") Order by sortGrp, sortLine "
                    TblUoM = Base.GetSQLQuery(mSQL, Session("dbName"))
                    cboGvUom.Items.Clear()
                    ' GVValue starts as the row's current unit text. When it matches a unit code
                    ' regardless of case, it is rewritten into that item's full value so
                    ' SelectedValue can find it. For example, "box" against unit BOX with price
                    ' 12.5 and baseQty 24 becomes "BOX<__>12.5<__>24", and a blank unit matches
                    ' the blank row as "<__>0<__>1".
                    Dim GVValue As String = Trim(txtUOM.Text)
                    For Each Row As Object In TblUoM.Rows
                        Dim mListItem As ListItem
                        mListItem = New ListItem
                        mListItem = New ListItem
                        ' The item value packs the code, price and base quantity joined by "<__>",
                        ' while the visible text shows only the code.
                        mListItem.Value = UCase(Row("UoMcode")) & "<__>" & Row("price") & "<__>" & Row("baseQty")
                        mListItem.Text = UCase(Row("UoMcode"))
                        If UCase(GVValue) = UCase(Row("UoMcode")) Then
                            GVValue = UCase(GVValue) & "<__>" & Row("price") & "<__>" & Row("baseQty")
                        End If
                        cboGvUom.Items.Add(mListItem)
                    Next
                    ' This is the composite value when a match was found. Otherwise it is the
                    ' plain unit text, which matches no item value unless it already carries the
                    ' packed form.
                    cboGvUom.SelectedValue = GVValue
                End If
            End If

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ' The header row decides which dimension columns are shown, so ValidateDimension only
            ' checks dimensions whose column headers exist in the grid.
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub
    ''' <summary>
    ''' Returns False and sets mMessage for the first active dimension whose code box on gvRow is
    ''' blank. Otherwise it returns True and leaves mMessage as the caller passed it.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim Tbl As New DataTable
        Dim Base As New BasePage
        Dim mSQL As String = ""

        Dim ChkValue As String = ""
        Dim DimActive1 As String = ""
        Dim DimActive2 As String = ""
        Dim DimActive3 As String = ""
        Dim DimActive4 As String = ""
        Dim DimActive5 As String = ""
        Dim DimName1 As String = ""
        Dim DimName2 As String = ""
        Dim DimName3 As String = ""
        Dim DimName4 As String = ""
        Dim DimName5 As String = ""
        ' The five code boxes are taken from the passed row, not from the rows of the loop below.
        Dim dimCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim dimCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim dimCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim dimCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim dimCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        mSQL = "Select dimName," _
            & "       ifnull(dimActive,0) as dimActive," _
            & "       ifnull(DimDesc,'') as DimDesc" _
            & " From dimension" _
            & " Order by dimcode "
        Tbl = Base.GetSQLQuery(mSQL, Session("dbName"))
        ' ifnull turns a missing active flag into 0 and a missing description into an empty
        ' string. Rows whose dimName is not exactly "Dimension 1" to "Dimension 5" are ignored,
        ' and a dimension with no row keeps an empty flag, so it counts as inactive.
        For Each item In Tbl.Rows
            Select Case item("dimName")
                Case "Dimension 1"
                    DimActive1 = item("dimActive")
                    DimName1 = item("DimDesc")
                Case "Dimension 2"
                    DimActive2 = item("dimActive")
                    DimName2 = item("DimDesc")
                Case "Dimension 3"
                    DimActive3 = item("dimActive")
                    DimName3 = item("DimDesc")
                Case "Dimension 4"
                    DimActive4 = item("dimActive")
                    DimName4 = item("DimDesc")
                Case "Dimension 5"
                    DimActive5 = item("dimActive")
                    DimName5 = item("DimDesc")
            End Select

        Next item
        ' Exit For stops the outer loop after its first row. The column checks therefore run once
        ' when the grid has any rows, always against gvRow's boxes, and an empty grid skips them
        ' and returns True.
        For Each gridRow As GridViewRow In gv.Rows
            For count As Integer = 0 To gv.Columns.Count - 1
                ' A dimension is checked only when a column header matches its name exactly. The
                ' first such column, in column order, whose flag is "1" and whose code is blank or
                ' only whitespace ends the check. For example, Dimension 2 active with description
                ' Project and txtOcrCode2 blank gives "Kindly choose an entry for Project."
                Dim GvHeader As String = gv.Columns(count).HeaderText
                Select Case GvHeader
                    Case "Dimension 1"
                        If DimActive1 = "1" Then
                            If Trim(dimCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & DimName1 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If DimActive2 = "1" Then
                            If Trim(dimCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & DimName2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If DimActive3 = "1" Then
                            If Trim(dimCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & DimName3 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If DimActive4 = "1" Then
                            If Trim(dimCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & DimName4 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If DimActive5 = "1" Then
                            If Trim(dimCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & DimName5 & "."
                                Return False
                            End If
                        End If
                End Select
            Next
            Exit For
        Next
        ' Reached when every active dimension shown in the grid has a code, or when the grid has
        ' no rows.
        Return True
    End Function

End Class
