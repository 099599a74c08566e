' Sets up the editable controls in each line row of the credit memo grid as it is data-bound, and
' checks that active accounting dimensions have codes before a line is accepted. OnRowDataBound
' fills each data row's dropdowns from database queries using the session's database name, then
' selects the value already saved in that row's hidden labels. Rows with a negative quantity get a
' reduced setup with the warehouse locked. ValidateDimension reads which dimensions are active and
' reports the first active one left blank through its ByRef message.
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient
Imports System.Data.Odbc
Imports System.Web.UI.WebControls

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs once per grid row during DataBind. Data rows get their dropdowns built and their saved
    ''' values selected. The header row is passed to ShowAndHideDimension together with gvList.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)

        Dim dt As New DataTable
        Dim dB As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then


            ' Add Warehouse Code Option
            Dim txtQty As TextBox = CType(e.Row.FindControl("txtItemQty"), TextBox)
            ' Warehouse, tax code and UoM dropdowns are looked up by ID, so each must exist in the
            ' row template or the later calls on them fail.
            Dim cboGvWarehouse As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim cboGvTaxCode As DropDownList = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim cboGvUom As DropDownList = CType(e.Row.FindControl("cboGvUom"), DropDownList)
            ' Cell 1 holds the item code, which is used only to look up the item price in the UoM
            ' query below.
            Dim tItemCode As String = e.Row.Cells(1).Text

            Dim lblUOM As Label = CType(e.Row.FindControl("lblUOM"), Label)
            Dim txtUOM As TextBox = CType(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = CType(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnit As TextBox = CType(e.Row.FindControl("txtItemsPerUnit"), TextBox)

            Dim cboGvWtax As DropDownList = CType(e.Row.FindControl("cboGvWtax"), DropDownList)
            Dim lblGvWtax As Label = CType(e.Row.FindControl("lblGvWtax"), Label)
            Dim cboVATInc As DropDownList = CType(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATInc As Label = CType(e.Row.FindControl("lblVATInc"), Label)

            ' The quantity text is compared with zero as a number. A negative quantity skips
            ' warehouse loading, custom-field setup and UoM setup, and keeps only the tax, W-tax
            ' and VAT-inclusive lists.
            If txtQty.Text < 0 Then
                cboGvWarehouse.Enabled = False
                ' For negative quantities the warehouse list holds just one blank, selected,
                ' disabled entry, so no warehouse can be picked.
                cboGvWarehouse.Items.Add(New ListItem("", ""))
                cboGvWarehouse.Items.FindByValue("").Selected = True

                Dim dt0 As New DataTable
                ' The union adds a blank code so "no tax code" is selectable. Sorting by code puts
                ' that blank row first.
                strSQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dt0 = dB.GetSQLQuery(strSQL, Session("dbName"))
                cboGvTaxCode.DataSource = dt0
                cboGvTaxCode.DataTextField = "code"
                cboGvTaxCode.DataValueField = "code"
                cboGvTaxCode.DataBind()

                Dim strTaxCode1 As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' If the row's saved tax code is missing from the active list, it is appended so
                ' the selection on the next line always finds an item.
                If cboGvTaxCode.Items.FindByValue(strTaxCode1) Is Nothing Then cboGvTaxCode.Items.Add(New ListItem(strTaxCode1, strTaxCode1))
                cboGvTaxCode.Items.FindByValue(strTaxCode1).Selected = True


                '==========================================================================
                ' W-tax and VAT-Inc
                '
                cboGvWtax.Items.Clear()
                ' Both Yes/No lists are cleared before filling because the row is rebuilt on every
                ' bind. The saved "Y" or "N" is read from the matching label.
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text


                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

            Else
                Dim dti As New DataTable
                ' Only active warehouses whose name does not contain "variance" are listed. Main
                ' warehouses come first, then codes in order, and codes are upper-cased to match
                ' the upper-cased saved value further down.
                strSQL = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1    and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
                dti = dB.GetSQLQuery(strSQL, Session("dbName"))


                cboGvWarehouse.DataSource = dti
                cboGvWarehouse.DataTextField = "warehouseCode"
                cboGvWarehouse.DataValueField = "warehouseCode"
                cboGvWarehouse.DataBind()
                dti = Nothing


                ' Each user-defined line field is described by a row from CustomFields. Its
                ' aliasID gives the control ID suffix and the data column name "U_" plus aliasID.
                dti = CustomFields(g_TableNameLine)
                For Each drow In dti.Rows
                    ' A validation type of "N" means a free-entry textbox named txtU_ plus
                    ' aliasID. "V" means a dropdown named cboU_ plus aliasID whose choices come
                    ' from the field's table and field IDs.
                    If drow("validationType") = "N" Then
                        Dim txtCF As TextBox = CType(e.Row.FindControl("txtU_" & drow("aliasID")), TextBox)
                        ' The stored value comes from the bound DataRowView, so the grid's data
                        ' source must contain a U_ column for every custom field returned.
                        txtCF.Text = TryCast(e.Row.DataItem, DataRowView).Row("U_" & drow("aliasID")).ToString()
                        txtCF.CssClass = "gvTextEdit"
                        ' Data type picks the input style: A is single-line text, T is multi-line
                        ' text, N becomes an HTML number input, and D becomes a date input. Under
                        ' D, a structure type of T switches it to a time input.
                        Select Case drow("datatype")
                            Case "A"
                                txtCF.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtCF.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtCF.Attributes.Add("type", "number")
                            Case "D"
                                Select Case drow("structuretype")
                                    Case "D"
                                        txtCF.Attributes.Add("type", "date")
                                    Case "T"
                                        txtCF.Attributes.Add("type", "time")
                                    Case Else
                                        txtCF.Attributes.Add("type", "date")
                                End Select

                        End Select

                    ElseIf drow("validationType") = "V" Then
                        Dim dgl As DropDownList = CType(e.Row.FindControl("cboU_" & drow("aliasID")), DropDownList)
                        PopulateDropDownUDF(dgl, drow("tableID"), drow("FieldID"))
                        ' The dropdown is filled before its saved value is selected, because
                        ' selection needs the items to be present.
                        dgl.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row("U_" & drow("aliasID")).ToString()
                        dgl.CssClass = "gvTextEdit"

                    End If
                Next


                ' The saved warehouse is upper-cased to match the upper-cased list. If it is no
                ' longer active or listed, it is appended so the row still shows it.
                Dim tWarehouseCode As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                If cboGvWarehouse.Items.FindByValue(tWarehouseCode) Is Nothing Then cboGvWarehouse.Items.Add(New ListItem(tWarehouseCode, tWarehouseCode))
                cboGvWarehouse.Items.FindByValue(tWarehouseCode).Selected = True

                Dim dt0 As New DataTable
                strSQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dt0 = dB.GetSQLQuery(strSQL, Session("dbName"))
                cboGvTaxCode.DataSource = dt0
                cboGvTaxCode.DataTextField = "code"
                cboGvTaxCode.DataValueField = "code"
                cboGvTaxCode.DataBind()

                Dim strTaxCode1 As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                If cboGvTaxCode.Items.FindByValue(strTaxCode1) Is Nothing Then cboGvTaxCode.Items.Add(New ListItem(strTaxCode1, strTaxCode1))
                ' Same tax-code handling as the negative branch, except selection goes through
                ' SelectedValue.
                cboGvTaxCode.SelectedValue = strTaxCode1

                '==========================================================================
                ' W-tax and VAT-Inc
                '
                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text


                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

                ' Rev: 20230502 (Uom)
                ' Populate cboUom DropDown
                ' For OUTR, Quantity should be editable
                If Trim(lblUOM.Text) = "-1" Then
                    ' A UoM group of -1 means the row has no group. The unit is then typed freely
                    ' and items-per-unit stays editable.
                    txtUOM.Visible = True
                    cboGvUom.Visible = False
                    txtItemsPerUnit.Enabled = True

                Else
                    ' With a real UoM group, the unit is chosen from the dropdown, and
                    ' items-per-unit is locked because base quantity comes from the group.
                    txtUOM.Visible = False
                    cboGvUom.Visible = True
                    ' For OUTR, if UoM Group -1, then NO BaseQty
                    txtItemsPerUnit.Enabled = False
                    ' Item Price

                    Dim dt1 As New DataTable
                    ' Lists the group's units in lineNum order after a blank row (baseQty 1, price
                    ' 0, sortGrp 0) that always sorts first. The price is looked up through the
                    ' customer's price list for the session branch and this item. Nested ifnull
                    ' gives 0 when there is no customer or no price row, and the same price is
                    ' shown on every unit.
                    strSQL = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine) Union " _
                             & "(SELECT UoMCode," _
                             & "         UoMName," _
                             & "         baseQty," _
                             & "          ifnull((SELECT" _
                             & "                   ifnull(p.price,0) as price" _
                             & "                from Customer c" _
                             & "                Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "' and p.itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(tItemCode)) & "' " _
                             & "               Where c.code = '" & MySqlHelper.EscapeString(Convert.ToString(txtCustomerCode.Text)) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " _
                             & "FROM ugp1  " _
                             & "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " _
                             & "where ugp1.ugpEntry = '" & MySqlHelper.EscapeString(Convert.ToString(lblUOM.Text)) & "' " _
                             & ") Order by sortGrp, sortLine "
                    dt1 = dB.GetSQLQuery(strSQL, Session("dbName"))
                    cboGvUom.Items.Clear()

                    ' The unit saved in txtUOM is turned into a full dropdown value in the loop,
                    ' so it can be selected by value afterwards.
                    Dim UoMName As String = Trim(txtUOM.Text)
                    For Each dr In dt1.Rows
                        Dim litem As New ListItem
                        litem = New ListItem
                        ' Each item value packs code, price and base quantity separated by "<__>"
                        ' while the text shows only the code. For example, code "box" with price
                        ' 120 and baseQty 12 becomes "BOX<__>120<__>12".
                        litem.Value = UCase(dr("UoMcode")) & "<__>" & dr("price") & "<__>" & dr("baseQty")
                        litem.Text = UCase(dr("UoMcode"))
                        ' Matching ignores case. An empty saved unit matches the blank row and
                        ' becomes "<__>0<__>1", which selects the blank entry.
                        If UCase(UoMName) = UCase(dr("UoMcode")) Then UoMName = UCase(UoMName) & "<__>" & dr("price") & "<__>" & dr("baseQty")
                        cboGvUom.Items.Add(litem)
                    Next
                    ' If no unit code matched, UoMName stays as the plain typed text rather than a
                    ' packed value.
                    cboGvUom.SelectedValue = UoMName

                End If

            End If
        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ' Add Dimension Label
            ' Form Details
            ShowAndHideDimension(e.Row, gvList)
        End If

    End Sub

    ''' <summary>
    ''' Returns False with mMessage set for the first active dimension whose code box in gvRow is
    ''' blank, and returns True otherwise. Only dimensions shown as grid columns are checked.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As Web.UI.WebControls.GridView, ByRef mMessage As String) As Boolean
        Dim dt As New DataTable
        Dim dB As New BasePage
        Dim strSQL As String = ""

        Dim d1 As String = "" 'Dimension 1
        Dim d2 As String = "" 'Dimension 2
        Dim d3 As String = "" 'Dimension 3
        Dim d4 As String = "" 'Dimension 4
        Dim d5 As String = "" 'Dimension 5

        Dim d1_name As String = "" 'Dimension 1 Name
        Dim d2_name As String = "" 'Dimension 2 Name
        Dim d3_name As String = "" 'Dimension 3 Name
        Dim d4_name As String = "" 'Dimension 4 Name
        Dim d5_name As String = "" 'Dimension 5 Name

        Dim ctrlD1 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)  'Dimension Code 1
        Dim ctrlD2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox) 'Dimension Code 2
        Dim ctrlD3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox) 'Dimension Code 3
        Dim ctrlD4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox) 'Dimension Code 4
        Dim ctrlD5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox) 'Dimension Code 5


        ' Missing active flags and descriptions default to 0 and empty, so a dimension with no
        ' flag counts as inactive.
        strSQL = "Select dimName, " _
            & "      ifnull(dimActive,0) as dimActive, " _
            & "      ifnull(DimDesc,'') as DimDesc " _
            & "From dimension Order by dimcode "
        dt = dB.GetSQLQuery(strSQL, Session("dbName"))

        ' Rows are matched by dimName text, so only names exactly "Dimension 1" to "Dimension 5"
        ' set a flag. The flags are kept as strings and compared with "1" below.
        For Each drow In dt.Rows
            Select Case drow("dimName")
                Case "Dimension 1"
                    d1 = drow("dimActive")
                    d1_name = drow("DimDesc")
                Case "Dimension 2"
                    d2 = drow("dimActive")
                    d2_name = drow("DimDesc")
                Case "Dimension 3"
                    d3 = drow("dimActive")
                    d3_name = drow("DimDesc")
                Case "Dimension 4"
                    d4 = drow("dimActive")
                    d4_name = drow("DimDesc")
                Case "Dimension 5"
                    d5 = drow("dimActive")
                    d5_name = drow("DimDesc")
            End Select
        Next

        ' Column headers are the same for every row, while the code boxes checked come from gvRow.
        ' If gv has no rows, nothing is checked and the function returns True.
        For Each row As GridViewRow In gv.Rows
            For j As Integer = 0 To gv.Columns.Count - 1
                ' Get Cell Header 
                Dim headerText As String = gv.Columns(j).HeaderText

                ' A dimension is checked only if a column carries its exact header text. For
                ' example, if Dimension 2 is active with description "Cost Center" and txtOcrCode2
                ' is blank, the message is "Kindly choose an entry for Cost Center." and False is
                ' returned.
                Select Case headerText
                    Case "Dimension 1"
                        If d1 = "1" Then  ' Dimension Active
                            If Trim(ctrlD1.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + d1_name + "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If d2 = "1" Then  ' Dimension Active
                            If Trim(ctrlD2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + d2_name + "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If d3 = "1" Then  ' Dimension Active
                            If Trim(ctrlD3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + d3_name + "."
                                Return False
                            End If
                        End If

                    Case "Dimension 4"
                        If d4 = "1" Then  ' Dimension Active
                            If Trim(ctrlD4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + d4_name + "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If d5 = "1" Then  ' Dimension Active
                            If Trim(ctrlD5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + d5_name + "."
                                Return False
                            End If
                        End If

                End Select

            Next
            ' Leaves the row loop after the first pass, so the column scan runs only once.
            Exit For
        Next

        ' Reached when every active dimension with a visible column has a non-blank code, or when
        ' the grid has no rows.
        Return True

    End Function

End Class
