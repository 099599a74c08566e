' Prepares each line row of the invoice item grid as it is data-bound, and checks required
' dimension entries for a line. OnRowDataBound fills each data row's drop-downs from queries run
' through BasePage.GetSQLQuery against the database named in Session("dbName"). It then selects
' the value held in that row's labels, appending that value when the query did not return it. Rows
' with a negative quantity get a shorter setup, while other rows also get warehouse, user-defined
' field and unit-of-measure setup. ValidateDimension reads the dimension setup and reports the
' first active dimension column whose text box in the given row is empty.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles RowDataBound for the grid: data rows get their editors filled, header rows are
    ''' passed to ShowAndHideDimension with gvList, and other row types are left untouched.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)

        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim SQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then

            ' Controls are looked up by ID in the row template; ItemCode comes from the bound text
            ' of the second cell, so that column must stay at index 1.
            Dim txtItemQty As TextBox = DirectCast(e.Row.FindControl("txtItemQty"), TextBox)
            Dim cboWarehouse_gvlist As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim cboTaxCode_gvList As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim cboUoM As DropDownList = DirectCast(e.Row.FindControl("cboGvUom"), DropDownList)
            Dim ItemCode As String = e.Row.Cells(1).Text
            Dim lblUOM As Label = DirectCast(e.Row.FindControl("lblUOM"), Label)
            Dim txtUoM As TextBox = DirectCast(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = DirectCast(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnit As TextBox = DirectCast(e.Row.FindControl("txtItemsPerUnit"), TextBox)
            Dim cboGvWtax As DropDownList = DirectCast(e.Row.FindControl("cboGvWtax"), DropDownList)
            Dim lblGvWtax As Label = DirectCast(e.Row.FindControl("lblGvWtax"), Label)
            Dim cboVATInc As DropDownList = DirectCast(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATInc As Label = DirectCast(e.Row.FindControl("lblVATInc"), Label)

            ' Lines with a negative quantity take this shorter setup, in which no warehouse list,
            ' user-defined fields or unit-of-measure choices are prepared.
            If txtItemQty.Text < 0 Then   ''for negative ols
                cboWarehouse_gvlist.Enabled = False
                ' The blank item is added and selected so the disabled warehouse drop-down shows
                ' no warehouse.
                cboWarehouse_gvlist.Items.Add(New ListItem("", ""))
                cboWarehouse_gvlist.Items.FindByValue("").Selected = True

                Dim dtTaxNegOls As New DataTable
                ' The union puts an empty code ahead of the active tax groups in category O, so a
                ' line can have no tax code; ordering by code places the blank first.
                SQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dtTaxNegOls = oBase.GetSQLQuery(SQL, Session("dbName"))
                cboTaxCode_gvList.DataSource = dtTaxNegOls
                cboTaxCode_gvList.DataTextField = "code"
                cboTaxCode_gvList.DataValueField = "code"
                cboTaxCode_gvList.DataBind()

                Dim Taxcode_gvlist As String = DirectCast(e.Row.FindControl("lblTaxCode"), Label).Text
                ' A code the query did not return, such as an inactive group, is appended so that
                ' FindByValue on the next line finds an item instead of returning Nothing.
                If cboTaxCode_gvList.Items.FindByValue(Taxcode_gvlist) Is Nothing Then cboTaxCode_gvList.Items.Add(New ListItem(Taxcode_gvlist, Taxcode_gvlist))
                cboTaxCode_gvList.Items.FindByValue(Taxcode_gvlist).Selected = True

                ' Items are cleared before being added so each bind starts from just Yes and No;
                ' the label must hold Y or N for SelectedValue to match an item.
                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

            Else

                '---- Populate Warehouse ----
                Dim dt_Wrhse As New DataTable
                ' Only active warehouses whose names do not contain "variance" are offered, main
                ' warehouses first and then by code, upper-cased so they match the upper-cased
                ' label value below.
                SQL = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1" & _
                   "    and (not warehousename like '%variance%' ) " & _
                   "Order by isMain desc, warehouseCode "

                dt_Wrhse = oBase.GetSQLQuery(SQL, Session("dbName"))
                cboWarehouse_gvlist.DataSource = dt_Wrhse
                cboWarehouse_gvlist.DataTextField = "warehouseCode"
                cboWarehouse_gvlist.DataValueField = "warehouseCode"
                cboWarehouse_gvlist.DataBind()
                dt_Wrhse = Nothing


                '**********************************************************************************
                ' Set User Defined fields
                '**********************************************************************************
                dt_Wrhse = CustomFields(g_TableNameLine)

                For Each dr In dt_Wrhse.Rows
                    Select Case dr("validationType")
                        Case "N"
                            ' Validation type N is a free-entry text box filled from the bound
                            ' row's U_ column; this needs the row's DataItem to be a DataRowView,
                            ' since TryCast otherwise yields Nothing.
                            Dim txtRow As TextBox = DirectCast(e.Row.FindControl("txtU_" & dr("aliasID")), TextBox)
                            txtRow.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr("aliasID")).ToString
                            txtRow.CssClass = "gvTextEdit"

                            ' The data type picks the editor: A gives a single line, T a
                            ' multi-line box, N an HTML number input, and D a date input unless
                            ' structuretype is T, which gives a time input.
                            Select Case dr("datatype")
                                Case "A"
                                    txtRow.TextMode = TextBoxMode.SingleLine
                                Case "T"
                                    txtRow.TextMode = TextBoxMode.MultiLine
                                Case "N"
                                    txtRow.Attributes.Add("type", "number")
                                Case "D"
                                    Select Case dr("structuretype")
                                        Case "D"
                                            txtRow.Attributes.Add("type", "date")
                                        Case "T"
                                            txtRow.Attributes.Add("type", "time")
                                        Case Else
                                            txtRow.Attributes.Add("type", "date")
                                    End Select
                            End Select

                        ' Validation type V is a drop-down filled by PopulateDropDownUDF for the
                        ' field's table and field IDs before the stored value is selected.
                        Case "V"
                            Dim cboRow As DropDownList = DirectCast(e.Row.FindControl("cboU_" & dr("aliasID")), DropDownList)
                            PopulateDropDownUDF(cboRow, dr("tableID"), dr("FieldID"))

                            cboRow.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr("aliasID")).ToString
                            cboRow.CssClass = "gvTextEdit"
                    End Select
                Next

                '-----------------------------
                ' Warehouse
                '-----------------------------
                Dim warehouse_gvlist As String = UCase(DirectCast(e.Row.FindControl("lblWrhse"), Label).Text)
                ' Upper-casing the label value lets it match the upper-cased list; a warehouse
                ' missing from the list, such as an inactive one, is appended so the next line has
                ' an item to mark as selected.
                If cboWarehouse_gvlist.Items.FindByValue(warehouse_gvlist) Is Nothing Then cboWarehouse_gvlist.Items.Add(New ListItem(warehouse_gvlist, warehouse_gvlist))
                cboWarehouse_gvlist.Items.FindByValue(warehouse_gvlist).Selected = True

                '------------------------------------------------------------------------------------
                'Tax Code
                '------------------------------------------------------------------------------------

                Dim dt_Tax As New DataTable
                SQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dt_Tax = oBase.GetSQLQuery(SQL, Session("dbName"))
                cboTaxCode_gvList.DataSource = dt_Tax
                cboTaxCode_gvList.DataTextField = "code"
                cboTaxCode_gvList.DataValueField = "code"
                cboTaxCode_gvList.DataBind()

                Dim Taxcode_gvlist As String = DirectCast(e.Row.FindControl("lblTaxCode"), Label).Text
                If cboTaxCode_gvList.Items.FindByValue(Taxcode_gvlist) Is Nothing Then cboTaxCode_gvList.Items.Add(New ListItem(Taxcode_gvlist, Taxcode_gvlist))
                cboTaxCode_gvList.Items.FindByValue(Taxcode_gvlist).Selected = True

                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

                '--- If Item has UoM Entry ---
                If Trim(lblUOM.Text) = "-1" Then
                    ' An lblUOM of -1 means the item has no unit group: the unit is typed into
                    ' txtUOM and items per unit stays editable.
                    txtUoM.Visible = True
                    cboUoM.Visible = False
                    txtItemsPerUnit.Enabled = True
                Else
                    ' Otherwise lblUOM holds the unit group entry, the unit is chosen from the
                    ' list, and items per unit is locked.
                    txtUoM.Visible = False
                    cboUoM.Visible = True
                    txtItemsPerUnit.Enabled = False

                    Dim dtUOM1 As New DataTable
                    ' The first part adds a blank unit with base quantity 1 and price 0. The
                    ' second lists the group's units from ugp1 with the customer's price-list
                    ' price for this branch and item, or 0 when there is none. sortGrp keeps the
                    ' blank first and sortLine keeps the group's line order.
                    SQL = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine) " &
                       "Union " &
                       "(SELECT UoMCode,         UoMName,         baseQty,          ifnull((SELECT                   ifnull(p.price,0) as price                from Customer c                Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & Session("brcode") & "' and p.itemcode = '" & Replace(ItemCode, "'", "''") & "' " &
                       "               Where c.code = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " &
                       "FROM ugp1  " &
                       "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " &
                       "where ugp1.ugpEntry = '" & MySqlHelper.EscapeString(lblUOM.Text) & "' " &
                       ") Order by sortGrp, sortLine "

                    dtUOM1 = oBase.GetSQLQuery(SQL, Session("dbName"))
                    cboUoM.Items.Clear()

                    ' The unit already on the line is kept as typed text and compared
                    ' case-insensitively with each returned unit.
                    Dim vUOMChosen As String = Trim(txtUoM.Text)
                    For Each dr As Object In dtUOM1.Rows
                        Dim item As New ListItem
                        item = New ListItem
                        ' Each value packs code, price and base quantity with <__> separators, so
                        ' a unit box priced 120 with 12 per unit becomes BOX<__>120<__>12 while
                        ' the visible text shows BOX.
                        item.Value = UCase(dr("UoMcode")) & "<__>" & dr("price") & "<__>" & dr("baseQty")
                        item.Text = UCase(dr("UoMcode"))
                        ' On a match the chosen code is rewritten into the same packed form; an
                        ' empty unit matches the blank row and becomes <__>0<__>1.
                        If UCase(vUOMChosen) = UCase(dr("UoMcode")) Then
                            vUOMChosen = UCase(vUOMChosen) & "<__>" & dr("price") & "<__>" & dr("baseQty")
                        End If

                        cboUoM.Items.Add(item)
                    Next
                    ' SelectedValue needs the packed form built above to find the matching item.
                    cboUoM.SelectedValue = vUOMChosen
                End If


            End If

        Else
            ' Header rows let ShowAndHideDimension adjust the dimension columns once per bind,
            ' before any data row needs them.
            If e.Row.RowType = DataControlRowType.Header Then
                ShowAndHideDimension(e.Row, gvList)
            End If

        End If


    End Sub


    ''' <summary>
    ''' Returns True when every active dimension shown as a grid column has an entry in gvRow.
    ''' Otherwise it returns False, with mMessage set to a prompt naming that dimension's
    ''' description.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim SQL As String = ""
        '=============================================
        'Gather Dimension Setup
        '=============================================
        Dim vDim1Active As String = ""
        Dim vDim2Active As String = ""
        Dim vDim3Active As String = ""
        Dim vDim4Active As String = ""
        Dim vDim5Active As String = ""
        Dim vDim1Desc As String = ""
        Dim vDim2Desc As String = ""
        Dim vDim3Desc As String = ""
        Dim vDim4Desc As String = ""
        Dim vDim5Desc As String = ""

        ' FindControl on the first cell searches within the row's naming container, so these text
        ' boxes are found wherever they sit in the row.
        Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' dimActive and DimDesc default to 0 and an empty string when null, so a dimension with no
        ' setting is not required.
        SQL = "Select dimName, " & _
           "      ifnull(dimActive,0) as dimActive, " & _
           "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "

        dt = oBase.GetSQLQuery(SQL, Session("dbName"))

        ' Rows are matched on the exact names Dimension 1 to Dimension 5; a dimension absent from
        ' the table keeps an empty flag and is never required.
        For Each dr As Object In dt.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    vDim1Active = dr("dimActive")
                    vDim1Desc = dr("DimDesc")
                Case "Dimension 2"
                    vDim2Active = dr("dimActive")
                    vDim2Desc = dr("DimDesc")
                Case "Dimension 3"
                    vDim3Active = dr("dimActive")
                    vDim3Desc = dr("DimDesc")
                Case "Dimension 4"
                    vDim4Active = dr("dimActive")
                    vDim4Desc = dr("DimDesc")
                Case "Dimension 5"
                    vDim5Active = dr("dimActive")
                    vDim5Desc = dr("DimDesc")
            End Select
        Next
        '=============================================
        'Check if row gathering is mandatory or not
        '=============================================
        For Each row As GridViewRow In gv.Rows
            For i As Integer = 0 To gv.Columns.Count - 1
                Select Case gv.Columns(i).HeaderText
                    Case "Dimension 1"
                        ' The flag was copied from dimActive as text, so an active dimension
                        ' compares equal to "1".
                        If vDim1Active = "1" Then
                            If Trim(txtOcrCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + vDim1Desc + "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If vDim2Active = "1" Then
                            If Trim(txtOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + vDim2Desc + "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If vDim3Active = "1" Then
                            If Trim(txtOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + vDim3Desc + "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If vDim4Active = "1" Then
                            If Trim(txtOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + vDim4Desc + "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If vDim5Active = "1" Then
                            If Trim(txtOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " + vDim5Desc + "."
                                Return False
                            End If
                        End If
                End Select
            Next
            Exit For
        Next

        ' Also reached when gv has no rows, since the column scan runs only inside the row loop.
        Return True

    End Function

End Class
