' Fills in each layaway line row of a grid as the row is data-bound, and checks that required
' dimension entries are filled in. OnRowDataBound runs once per row. For data rows it loads
' warehouse, tax code, withholding-tax, VAT-inclusive, user-defined field and unit-of-measure
' lists from the database, then selects the values the row already holds in its labels and text
' boxes. For the header row it hands off to ShowAndHideDimension. Lines with a negative quantity
' get a reduced setup with the warehouse locked. ValidateDimension reads which of Dimension 1 to 5
' are active and reports the first active dimension column whose code box is empty in the given
' row.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Customer code entered on the form. It is read while each row binds, to pick the customer's
    ''' price list for the unit-of-measure prices, so its value at binding time decides the prices
    ''' shown.
    ''' </summary>
    Protected WithEvents txtCustomerCode As TextBox

#Region "Data Entry"

#Region "Beam Design"


    '=========================================================================================================================
    '[Start] - Dimension
    '=========================================================================================================================
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)

        Dim oDt As New DataTable
        Dim oCls As New BasePage

        Dim StrSql As String = ""

        ' Only data rows and the header row are handled; footer, pager and other row types pass
        ' through unchanged.
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim txtItemQty As TextBox = CType(e.Row.FindControl("txtItemQty"), TextBox)
            Dim ddlWarehouse As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            'Task Id#17664 - [UAT][NEW] layaway - dimension 1 is empty | 01-13-2021
            Dim ddlTaxCode As DropDownList = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim ddlUom As DropDownList = CType(e.Row.FindControl("cboGvUom"), DropDownList)
            ' The item code is taken from the text of the second cell and is used only in the
            ' unit-of-measure price lookup below.
            Dim ItemCode As String = e.Row.Cells(1).Text

            Dim lblUOM As Label = CType(e.Row.FindControl("lblUOM"), Label)
            Dim txtUOM As TextBox = CType(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = CType(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtUomPerUnit As TextBox = CType(e.Row.FindControl("txtItemsPerUnit"), TextBox)
            Dim ddlWtax As DropDownList = CType(e.Row.FindControl("cboGvWtax"), DropDownList)
            Dim lblWtax As Label = CType(e.Row.FindControl("lblGvWtax"), Label)
            Dim cboVATInc As DropDownList = CType(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATincl As Label = CType(e.Row.FindControl("lblVATInc"), Label)

            'Task Id#17664 - [UAT][NEW] layaway - dimension 1 is empty | 01-13-2021
            If txtItemQty.Text < 0 Then
                ' Reached for a negative quantity, with the quantity text converted to a number
                ' for the comparison. The warehouse list is locked and given one blank entry, and
                ' no user-defined field or unit-of-measure setup is done for the row.
                ddlWarehouse.Enabled = False
                ddlWarehouse.Items.Add(New ListItem("", ""))
                ddlWarehouse.Items.FindByValue("").Selected = True

                Dim tblwarehouse As New DataTable
                ' The union adds a blank code so a line can have no tax code; with Order by Code
                ' the empty string sorts ahead of every other code, so it becomes the first entry.
                StrSql = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                tblwarehouse = oCls.GetSQLQuery(StrSql, Session("dbName"))

                ddlTaxCode.DataSource = tblwarehouse
                ddlTaxCode.DataTextField = "code"
                ddlTaxCode.DataValueField = "code"
                ddlTaxCode.DataBind()

                ' The saved tax code comes from the row's label and is matched against the item
                ' values exactly as written.
                Dim wTax As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text

                ' FindByValue returns Nothing when the code is not listed, so a code in lblTaxCode
                ' that is not an active category 'O' tax code is added first.
                If ddlTaxCode.Items.FindByValue(wTax) Is Nothing Then ddlTaxCode.Items.Add(New ListItem(wTax, wTax))
                ddlTaxCode.Items.FindByValue(wTax).Selected = True

                ' The list is cleared before the fixed Yes/No entries are added, so each bind
                ' starts from just these two items; the saved label value is expected to be one of
                ' the item values, "Y" or "N".
                ddlWtax.Items.Clear()
                ddlWtax.Items.Add(New ListItem("Yes", "Y"))
                ddlWtax.Items.Add(New ListItem("No", "N"))
                ddlWtax.SelectedValue = lblWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))

                cboVATInc.SelectedValue = lblVATincl.Text
            Else
                Dim tblwarehouses As New DataTable
                ' Warehouse codes are upper-cased in the query, and any warehouse whose name
                ' contains "variance" is left out; main warehouses come first, then the rest by
                ' code.
                StrSql = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1 " & _
                        "   and (not warehousename like '%variance%' ) " & _
                        "Order by isMain desc, warehouseCode "
                tblwarehouses = oCls.GetSQLQuery(StrSql, Session("dbName"))

                ddlWarehouse.DataSource = tblwarehouses
                ddlWarehouse.DataTextField = "warehouseCode"
                ddlWarehouse.DataValueField = "warehouseCode"
                ddlWarehouse.DataBind()

                tblwarehouses = Nothing

                '=========================================================================================================================
                '[Start] - User Defined Fields
                '=========================================================================================================================
                Dim oTable As DataTable
                Dim dr As Object

                ' Each row of the returned table describes one user-defined field of the line
                ' table. Its aliasID links the grid control (txtU_ or cboU_ plus the alias) to the
                ' data column (U_ plus the alias) of the row's DataRowView.
                oTable = CustomFields(g_TableNameLine)

                For Each dr In oTable.Rows
                    ' Validation type "N" means free entry in a text box and "V" means a drop-down
                    ' of valid values; rows with any other validation type are skipped.
                    If dr.Item("validationType") = "N" Then
                        Dim txtUDF As TextBox = DirectCast(e.Row.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                        txtUDF.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr.Item("aliasID")).ToString
                        txtUDF.CssClass = "gvTextEdit"

                        ' The data type sets the input kind: "A" is single line, "T" is multi-line
                        ' and "N" is a browser number input. "D" is a date or time input chosen by
                        ' structure type, falling back to date; other data types leave the text
                        ' box as it is.
                        Select Case dr.Item("datatype")
                            Case "A"
                                txtUDF.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtUDF.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtUDF.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr.Item("structuretype")
                                    Case "D"
                                        txtUDF.Attributes.Add("type", "date")
                                    Case "T"
                                        txtUDF.Attributes.Add("type", "time")
                                    Case Else
                                        txtUDF.Attributes.Add("type", "date")
                                End Select
                        End Select

                    ElseIf dr.Item("validationType") = "V" Then

                        Dim cboUDF As DropDownList = DirectCast(e.Row.FindControl("cboU_" & dr.Item("aliasID")), DropDownList)

                        ' The drop-down is filled from the field's table and field IDs before the
                        ' stored value is looked up in it.
                        PopulateDropDownUDF(cboUDF, dr.Item("tableID"), dr.Item("FieldID"))
                        ' SelectedValue rejects a value that is not among the list items, so a
                        ' stored value that is not among the field's valid values is not selected.
                        If cboUDF.Items.FindByValue(TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr.Item("aliasID")).ToString) IsNot Nothing Then
                            cboUDF.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr.Item("aliasID")).ToString
                        End If
                        cboUDF.CssClass = "gvTextEdit"

                    End If
                Next

                '=========================================================================================================================
                '[End] - User Defined Fields
                '=========================================================================================================================

                Dim wRHSE As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)

                ' A saved warehouse that is not an active, listed code is added, as FindByValue
                ' would return Nothing.
                If ddlWarehouse.Items.FindByValue(wRHSE) Is Nothing Then ddlWarehouse.Items.Add(New ListItem(wRHSE, wRHSE))
                ' Both the list (through ucase in the SQL) and the saved label are upper-cased, so
                ' a code saved as "wh01" matches the listed "WH01".
                ddlWarehouse.Items.FindByValue(wRHSE).Selected = True

                Dim tblwarehouse As New DataTable
                StrSql = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                tblwarehouse = oCls.GetSQLQuery(StrSql, Session("dbName"))

                ddlTaxCode.DataSource = tblwarehouse
                ddlTaxCode.DataTextField = "code"
                ddlTaxCode.DataValueField = "code"
                ddlTaxCode.DataBind()

                Dim wTax As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text

                If ddlTaxCode.Items.FindByValue(wTax) Is Nothing Then ddlTaxCode.Items.Add(New ListItem(wTax, wTax))
                ddlTaxCode.Items.FindByValue(wTax).Selected = True

                ddlWtax.Items.Clear()
                ddlWtax.Items.Add(New ListItem("Yes", "Y"))
                ddlWtax.Items.Add(New ListItem("No", "N"))
                ddlWtax.SelectedValue = lblWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))

                cboVATInc.SelectedValue = lblVATincl.Text

                ' A UOM group of "-1" marks a line with a free-text unit, so the text box is shown
                ' and items per unit can be edited. Otherwise the unit comes from the group's unit
                ' list and items per unit is locked.
                If Trim(lblUOM.Text) = "-1" Then
                    txtUOM.Visible = True
                    ddlUom.Visible = False
                    txtUomPerUnit.Enabled = True
                Else
                    txtUOM.Visible = False
                    ddlUom.Visible = True
                    txtUomPerUnit.Enabled = False

                    Dim tblUom As New DataTable
                    ' Builds the unit list for the group in lblUOM: a blank first entry (sortGrp
                    ' 0, base quantity 1, price 0), then the group's units in group line order.
                    ' The price is the customer's price-list price for this branch and item, or 0
                    ' when no customer or price row matches. It does not depend on the unit, so
                    ' every unit of the group shows the same price. Each value spliced into the
                    ' SQL goes through MySqlHelper.EscapeString.
                    StrSql = "(SELECT '' as UoMcode, " & _
                             "'' as UoMName, " & _
                             "1 as baseQty, " & _
                             "0 as price, 0 as sortGrp, 0 as sortLine) " & _
                             "Union " & _
                             "(SELECT UoMCode, " & _
                             "        UoMName, " & _
                             "        baseQty, " & _
                             "         ifnull((SELECT " & _
                             "                  ifnull(p.price,0) as price " & _
                             "               from Customer c " & _
                             "               Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "' and p.itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(ItemCode)) & "' " & _
                             "               Where c.code = '" & MySqlHelper.EscapeString(Convert.ToString(txtCustomerCode.Text)) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " & _
                             "FROM ugp1  " & _
                             "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " & _
                             "where ugp1.ugpEntry = '" & MySqlHelper.EscapeString(Convert.ToString(lblUOM.Text)) & "' " & _
                             ") Order by sortGrp, sortLine "

                    tblUom = oCls.GetSQLQuery(StrSql, Session("dbName"))

                    ddlUom.Items.Clear()

                    Dim strUOm As String = Trim(txtUOM.Text)

                    For Each rowdt As Object In tblUom.Rows
                        Dim item As New System.Web.UI.WebControls.ListItem
                        item = New ListItem
                        ' Each item's value packs the code, price and base quantity with "<__>"
                        ' separators. A unit "box" with price 250 and base quantity 12 gets the
                        ' value "BOX<__>250<__>12" and the text "BOX", so reading the selection
                        ' means splitting on that separator.
                        item.Value = UCase(rowdt("UoMcode")) & "<__>" & rowdt("price") & "<__>" & rowdt("baseQty")
                        item.Text = UCase(rowdt("UoMcode"))

                        ' When the row's saved unit matches a unit code case-insensitively, it is
                        ' turned into the same packed form so it can serve as the selected value;
                        ' saved "box" becomes "BOX<__>250<__>12".
                        If UCase(strUOm) = UCase(rowdt("UoMcode")) Then
                            strUOm = UCase(strUOm) & "<__>" & rowdt("price") & "<__>" & rowdt("baseQty")
                        End If

                        ddlUom.Items.Add(item)
                    Next

                    ddlUom.SelectedValue = strUOm
                End If

            End If

        ElseIf e.Row.RowType = DataControlRowType.Header Then

            ' For the header row, the row and the gvList grid are passed to ShowAndHideDimension.
            ShowAndHideDimension(e.Row, gvList)
        End If

    End Sub

    ''' <summary>
    ''' Returns False with mMessage set for the first required dimension left blank, and True
    ''' otherwise. Which dimensions are checked comes from the column headers of gv ("Dimension 1"
    ''' to "Dimension 5") combined with each dimension's active flag. The text checked is always
    ''' taken from gvRow's txtOcrCode boxes. Only mMessage is assigned, even though every parameter
    ''' is passed ByRef.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim oDt As New DataTable
        Dim oCls As New BasePage

        Dim StrSql As String = ""

        Dim iDimen1 As String = ""
        Dim iDimen2 As String = ""
        Dim iDimen3 As String = ""
        Dim iDimen4 As String = ""
        Dim iDimen5 As String = ""

        Dim iDimenDesc1 As String = ""
        Dim iDimenDesc2 As String = ""
        Dim iDimenDesc3 As String = ""
        Dim iDimenDesc4 As String = ""
        Dim iDimenDesc5 As String = ""

        Dim txtOcrCode1 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' ifnull turns a missing active flag into 0 and a missing description into an empty
        ' string, so the string variables below receive "0" or "" rather than a database null.
        StrSql = "Select dimName, " & _
                 "      ifnull(dimActive,0) as dimActive, " & _
                 "      ifnull(DimDesc,'') as DimDesc " & _
                 "From dimension Order by dimcode "

        oDt = oCls.GetSQLQuery(StrSql, Session("dbName"))

        ' Rows are matched by exact dimName, and any other name is ignored. A dimension with no
        ' row keeps its flag as "" and so counts as not required.
        For Each dr As Object In oDt.Rows
            Select Case dr.Item("dimName")
                Case "Dimension 1"
                    iDimen1 = dr.Item("dimActive")
                    iDimenDesc1 = dr.Item("DimDesc")
                Case "Dimension 2"
                    iDimen2 = dr.Item("dimActive")
                    iDimenDesc2 = dr.Item("DimDesc")
                Case "Dimension 3"
                    iDimen3 = dr.Item("dimActive")
                    iDimenDesc3 = dr.Item("DimDesc")
                Case "Dimension 4"
                    iDimen4 = dr.Item("dimActive")
                    iDimenDesc4 = dr.Item("DimDesc")
                Case "Dimension 5"
                    iDimen5 = dr.Item("dimActive")
                    iDimenDesc5 = dr.Item("DimDesc")
            End Select
        Next

        ' Because of the Exit For below, the body runs for the first grid row only, and the checks
        ' inside use gvRow rather than that row. With an empty grid no column is checked and True
        ' is returned.
        For Each dr As GridViewRow In gv.Rows
            ' Columns are walked in grid order, so when several dimensions are blank the message
            ' names the first such column.
            For columnIndex As Integer = 0 To gv.Columns.Count - 1
                Select Case gv.Columns(columnIndex).HeaderText
                    Case "Dimension 1"
                        ' A flag of "1" marks the dimension as required, and a code box that is
                        ' blank after trimming fails. For example, an active Dimension 2 described
                        ' as "Department", with only spaces in txtOcrCode2, gives "Kindly choose
                        ' an entry for Department.".
                        If iDimen1 = "1" Then
                            If Trim(txtOcrCode1.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & iDimenDesc1 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If iDimen2 = "1" Then
                            If Trim(txtOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & iDimenDesc2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If iDimen3 = "1" Then
                            If Trim(txtOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & iDimenDesc3 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If iDimen4 = "1" Then
                            If Trim(txtOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & iDimenDesc4 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If iDimen5 = "1" Then
                            If Trim(txtOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & iDimenDesc5 & "."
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
#End Region

End Class
