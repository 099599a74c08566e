' Sets up each line row of the invoice grid as it is data-bound, and checks that required
' dimension codes are filled in on a row. OnRowDataBound loads lookup lists with
' BasePage.GetSQLQuery against the session's dbName, and picks one of two set-ups depending on
' whether the row's quantity is negative; header rows go to ShowAndHideDimension instead. The UoM
' dropdown packs code, price and base quantity into each item value, so any code that reads its
' selection must split on "<__>". ValidateDimension reads the dimension settings and reports the
' first active dimension column whose code box is empty, and EscapeSqlLiteral prepares values
' spliced into the UoM price query.
Imports System.Data
Imports QCore
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

#Region "Dimension"

    ''' <summary>
    ''' Makes a string fit inside a single-quoted SQL literal by doubling backslashes and single
    ''' quotes, so "a'b\c" becomes "a''b\\c"; Nothing becomes an empty string rather than raising an
    ''' error.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Handles both data rows and the header row; every lookup query runs once per bound data row,
    ''' so a grid with many lines issues these queries for each one.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        Dim dt As New DataTable
        ' Only used for its GetSQLQuery helper, which runs the query against the database named in
        ' Session("dbName").
        Dim account As New BasePage
        Dim sql As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim txtQty As TextBox
            Dim cboWhse As DropDownList
            Dim cboUom As DropDownList
            Dim cboTaxCode As DropDownList

            txtQty = CType(e.Row.FindControl("txtItemQty"), TextBox)
            cboWhse = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            cboTaxCode = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            cboUom = CType(e.Row.FindControl("cboGvUom"), DropDownList)

            ' Item code from the second cell; it feeds the price lookup inside the UoM query
            ' further down.
            Dim ItemCode As String = e.Row.Cells(1).Text
            Dim lblUOMGrp As Label = CType(e.Row.FindControl("lblUOM"), Label)
            Dim txtUOGrp As TextBox = CType(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = CType(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnitGrp As TextBox = CType(e.Row.FindControl("txtItemsPerUnit"), TextBox)
            ' Note the pairing: this variable holds the cboGvWtax control with its lblGvWtax
            ' label, while cboVATGrp below holds cboVATInc with lblVATInc.
            Dim cboVATIncGrp As DropDownList = CType(e.Row.FindControl("cboGvWtax"), DropDownList)
            Dim lblVATIncGrp As Label = CType(e.Row.FindControl("lblGvWtax"), Label)
            Dim cboVATGrp As DropDownList = CType(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATGrp As Label = CType(e.Row.FindControl("lblVATInc"), Label)
            ' The quantity text is converted to a number for this comparison, so a line such as
            ' "-2" takes the negative branch, while "0" and positive values take the full set-up
            ' below.
            If txtQty.Text < 0 Then

                ' Negative-quantity rows get a disabled warehouse list holding just one blank
                ' entry, which is selected, so no warehouse can be chosen.
                cboWhse.Enabled = False


                cboWhse.Items.Add(New ListItem("", ""))
                cboWhse.Items.FindByValue("").Selected = True

                Dim dtTax As New DataTable
                ' The leading blank row lets a line have no tax code; only active codes in
                ' category 'O' are offered besides it.
                sql = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dtTax = account.GetSQLQuery(sql, Session("dbName"))
                cboTaxCode.DataSource = dtTax
                cboTaxCode.DataTextField = "code"
                cboTaxCode.DataValueField = "code"
                cboTaxCode.DataBind()
                Dim taxFind As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' A tax code that is not an active category 'O' code is added to the list, so
                ' FindByValue finds it.
                If cboTaxCode.Items.FindByValue(taxFind) Is Nothing Then cboTaxCode.Items.Add(New ListItem(taxFind, taxFind))
                ' Selecting the stored code is safe to do directly here because the line above
                ' guarantees an item with that value exists.
                cboTaxCode.Items.FindByValue(taxFind).Selected = True


                cboVATIncGrp.Items.Clear()
                cboVATIncGrp.Items.Add(New ListItem("Yes", "Y"))
                cboVATIncGrp.Items.Add(New ListItem("No", "N"))
                ' The Yes/No lists are rebuilt from scratch and then set from the hidden label, so
                ' the label text is expected to be "Y" or "N".
                cboVATIncGrp.SelectedValue = lblVATIncGrp.Text

                cboVATGrp.Items.Clear()
                cboVATGrp.Items.Add(New ListItem("Yes", "Y"))
                cboVATGrp.Items.Add(New ListItem("No", "N"))
                cboVATGrp.SelectedValue = lblVATGrp.Text
            Else

                Dim dtWarehouse As New DataTable
                ' Warehouse codes are upper-cased in the query and the row's stored warehouse is
                ' upper-cased below, so matching works regardless of the case they were saved in;
                ' warehouses whose name contains "variance" are left out and the main warehouse
                ' sorts first.
                sql = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1   " _
                    & " and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
                dtWarehouse = account.GetSQLQuery(sql, Session("dbName"))
                cboWhse.DataSource = dtWarehouse
                cboWhse.DataTextField = "warehouseCode"
                cboWhse.DataValueField = "warehouseCode"
                cboWhse.DataBind()
                dtWarehouse = Nothing
                '### --- insert udf for new row
                dtWarehouse = CustomFields(g_TableNameLine)

                For Each dtRow In dtWarehouse.Rows

                    ' Validation type "N" means a free-entry text box, filled from the row's bound
                    ' data; its data type picks the input mode: A single line, T multi-line, N a
                    ' number input, and D a date input unless the structure type is T, which gives
                    ' a time input.
                    If dtRow("validationType") = "N" Then
                        Dim txtDimUDF As TextBox = e.Row.FindControl("txtU_" & dtRow("aliasID"))
                        txtDimUDF.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dtRow("aliasID")).ToString
                        txtDimUDF.CssClass = "gvTextEdit"
                        Select Case dtRow("datatype")
                            Case "A"
                                txtDimUDF.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtDimUDF.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtDimUDF.Attributes.Add("type", "number")
                            Case "D"
                                Select Case (dtRow("structuretype"))
                                    Case "D"
                                        txtDimUDF.Attributes.Add("type", "date")
                                    Case "T"
                                        txtDimUDF.Attributes.Add("type", "time")
                                    Case Else
                                        txtDimUDF.Attributes.Add("type", "date")
                                End Select
                        End Select

                    ElseIf dtRow("validationType") = "V" Then

                        ' Validation type "V" means a list of allowed values: the dropdown is
                        ' filled first, then set to the row's stored value, so the order of these
                        ' two steps matters.
                        Dim cboDropDown As DropDownList = e.Row.FindControl("cboU_" & dtRow("aliasID"))
                        PopulateDropDownUDF(cboDropDown, dtRow("tableID"), dtRow("FieldID"))
                        cboDropDown.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dtRow("aliasID")).ToString
                        cboDropDown.CssClass = "gvTextEdit"

                    End If
                Next
                '### --- insert udf for new row end

                Dim lblWarehouseText As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                ' A stored warehouse missing from the active list (for example an inactive one) is
                ' added as its own item so the row still shows and keeps it.
                If cboWhse.Items.FindByValue(lblWarehouseText) Is Nothing Then cboWhse.Items.Add(New ListItem(lblWarehouseText, lblWarehouseText))
                cboWhse.Items.FindByValue(lblWarehouseText).Selected = True


                Dim dtTax As New DataTable
                sql = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dtTax = account.GetSQLQuery(sql, Session("dbName"))
                cboTaxCode.DataSource = dtTax
                cboTaxCode.DataTextField = "code"
                cboTaxCode.DataValueField = "code"
                cboTaxCode.DataBind()
                Dim taxFind As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                If cboTaxCode.Items.FindByValue(taxFind) Is Nothing Then cboTaxCode.Items.Add(New ListItem(taxFind, taxFind))
                cboTaxCode.Items.FindByValue(taxFind).Selected = True

                cboVATIncGrp.Items.Clear()
                cboVATIncGrp.Items.Add(New ListItem("Yes", "Y"))
                cboVATIncGrp.Items.Add(New ListItem("No", "N"))
                cboVATIncGrp.SelectedValue = lblVATIncGrp.Text

                cboVATGrp.Items.Clear()
                cboVATGrp.Items.Add(New ListItem("Yes", "Y"))
                cboVATGrp.Items.Add(New ListItem("No", "N"))
                cboVATGrp.SelectedValue = lblVATGrp.Text


                ' A UoM group of "-1" means the unit is typed by hand: the free text box and the
                ' items-per-unit box are editable and the UoM dropdown is hidden; any other group
                ' gets a dropdown of that group's units with items-per-unit locked.
                If Trim(lblUOMGrp.Text) = "-1" Then
                    txtUOGrp.Visible = True
                    cboUom.Visible = False
                    txtItemsPerUnitGrp.Enabled = True
                Else
                    txtUOGrp.Visible = False
                    cboUom.Visible = True
                    txtItemsPerUnitGrp.Enabled = False


                    Dim ItemUomTable As New DataTable
                    ' Returns a blank first row (sortGrp 0) and then the group's units in their
                    ' line order; the price column is the same for every unit, taken from the
                    ' customer's price list for this branch and item, and falls back to 0 when
                    ' there is none.
                    sql = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine) " _
                        & "Union " _
                        & "(SELECT UoMCode, " _
                        & "        UoMName, " _
                        & "        baseQty, " _
                        & "         ifnull((SELECT  " _
                        & "                 ifnull(p.price,0) as price " _
                        & "               from Customer c " _
                        & "               Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & EscapeSqlLiteral(Session("brcode")) & "' and p.itemcode = '" & EscapeSqlLiteral(ItemCode) & "' " _
                        & "               Where c.code = '" & EscapeSqlLiteral(txtCustomerCode.Text) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " _
                        & "FROM ugp1  " _
                        & "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " _
                        & "where ugp1.ugpEntry = '" & EscapeSqlLiteral(lblUOMGrp.Text) & "' " _
                        & ") Order by sortGrp, sortLine "

                    ItemUomTable = account.GetSQLQuery(sql, Session("dbName"))

                    cboUom.Items.Clear()
                    Dim CurrentValue As String = Trim(txtUOGrp.Text)
                    For Each itemRow In ItemUomTable.Rows
                        Dim ListLine As New ListItem
                        ListLine = New ListItem
                        ' Each value packs code, price and base quantity: a unit "box" with price
                        ' 12.5 and base quantity 10 gives value "BOX<__>12.5<__>10" and text
                        ' "BOX".
                        ListLine.Value = UCase(itemRow("UoMcode")) & "<__>" & itemRow("price") & "<__>" & itemRow("baseQty")
                        ListLine.Text = UCase(itemRow("UoMcode"))
                        ' The saved unit text is matched without regard to case and rewritten into
                        ' the same packed form, so the SelectedValue assignment below can find the
                        ' matching item.
                        If UCase(CurrentValue) = UCase(itemRow("UoMcode")) Then
                            CurrentValue = UCase(CurrentValue) & "<__>" & itemRow("price") & "<__>" & itemRow("baseQty")
                        End If
                        cboUom.Items.Add(ListLine)

                    Next
                    cboUom.SelectedValue = CurrentValue

                End If


            End If

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            '### --- insert udf for new row
            ShowAndHideDimension(e.Row, gvList)

            '### --- insert udf for new row  end

        End If
    End Sub

    ''' <summary>
    ''' Returns False with mMessage set to the first failure found, or True when no active dimension
    ''' is left empty; mMessage is only written on failure.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean


        Dim dtDimension As New DataTable
        Dim account As New BasePage
        Dim sqlDimension As String = ""

        Dim dim1Active As String = ""
        Dim dim2Active As String = ""
        Dim dim3Active As String = ""
        Dim dim4Active As String = ""
        Dim dim5Active As String = ""

        Dim dimDesc1 As String = ""
        Dim dimDesc2 As String = ""
        Dim dimDesc3 As String = ""
        Dim dimDesc4 As String = ""
        Dim dimDesc5 As String = ""

        Dim txtOcrCode1 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' Dimension settings are read by name; a dimension with no row here keeps an empty active
        ' flag and is never required.
        sqlDimension = "Select dimName, " _
                & "      ifnull(dimActive,0) as dimActive, " _
                & "      ifnull(DimDesc,'') as DimDesc " _
                & "From dimension Order by dimcode "
        dtDimension = account.GetSQLQuery(sqlDimension, Session("dbName"))


        For Each ItemRow In dtDimension.Rows
            ' dimActive comes back as 0 when null and is held as text, so only a stored value of 1
            ' makes a dimension required.
            Select Case ItemRow("dimName")
                Case "Dimension 1"
                    dim1Active = ItemRow("dimActive")
                    dimDesc1 = ItemRow("DimDesc")
                Case "Dimension 2"
                    dim2Active = ItemRow("dimActive")
                    dimDesc2 = ItemRow("DimDesc")
                Case "Dimension 3"
                    dim3Active = ItemRow("dimActive")
                    dimDesc3 = ItemRow("DimDesc")
                Case "Dimension 4"
                    dim4Active = ItemRow("dimActive")
                    dimDesc4 = ItemRow("DimDesc")
                Case "Dimension 5"
                    dim5Active = ItemRow("dimActive")
                    dimDesc5 = ItemRow("DimDesc")

            End Select
        Next

        ' The column scan runs once, since Exit For leaves after the first grid row, and the code
        ' boxes it checks all come from gvRow; a grid with no rows returns True without any check.
        For Each row As GridViewRow In gv.Rows
            For x = 0 To gv.Columns.Count - 1
                Dim ColName As String = gv.Columns(x).HeaderText
                ' Columns are matched by header text, so a dimension is only checked when the grid
                ' shows a column headed "Dimension N"; columns are checked left to right and the
                ' first empty required one wins.
                Select Case ColName
                    Case "Dimension 1"
                        If dim1Active = "1" Then
                            If Trim(txtOcrCode1.Text) = "" Then
                                ' For example, with Dimension 2 active, described as "Cost
                                ' Center", and txtOcrCode2 blank or only spaces, the message
                                ' becomes "Kindly choose an entry for Cost Center."
                                mMessage = "Kindly choose an entry for " & dimDesc1 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If dim2Active = "1" Then
                            If Trim(txtOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dimDesc2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If dim3Active = "1" Then
                            If Trim(txtOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dimDesc3 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If dim4Active = "1" Then
                            If Trim(txtOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dimDesc4 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If dim5Active = "1" Then
                            If Trim(txtOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dimDesc5 & "."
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
