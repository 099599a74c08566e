' Fills the editable controls of each quotation line grid row as it is bound, and checks that
' required dimension codes are entered on a line. OnRowDataBound branches on the row type. Each
' data row gets a delete confirmation, Y/N free-item and VAT-inclusive lists and a tax code list.
' Lines with a non-negative quantity also get a warehouse list filtered by user access,
' user-defined field controls and unit-of-measure choices that carry price and base quantity.
' Header rows are passed to ShowAndHideDimension. ValidateDimension reads the dimension table once
' and reports the first active dimension whose code box on the given row is blank, and SQL text
' built from session or form values passes through EscapeSqlText.
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Drawing.Color
Imports System.Math
Imports System.Data.OleDb
Imports System.Net.Mail
Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs once per bound row; only DataRow and Header rows are handled, so footer and pager rows
    ''' are left as the template made them. Every control looked up by ID must exist in the row
    ''' template, because each result is used directly after the cast.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim lnkDelete As LinkButton = CType(e.Row.FindControl("lnkDelete"), LinkButton)
            ' The script gets this button's UniqueID so the confirmation can post back for this
            ' exact line; a false return from the script cancels the click.
            lnkDelete.OnClientClick = "return confirmLineDelete(this,'" & lnkDelete.UniqueID & "');"

            'change the userdefined value textbox

            Dim txtItemQty As TextBox = CType(e.Row.FindControl("txtItemQty"), TextBox)
            Dim dblGvWhse As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim dblGvTax As DropDownList = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim dblGvUom As DropDownList = CType(e.Row.FindControl("cboGvUom"), DropDownList)
            Dim ItemCode As String = e.Row.Cells(1).Text
            Dim lblUom As Label = CType(e.Row.FindControl("lblUOM"), Label)
            Dim TxtUom As TextBox = CType(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblPcsPerUnit As Label = CType(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtPcsPerUnit As TextBox = CType(e.Row.FindControl("txtItemsPerUnit"), TextBox)
            Dim dblGvVatInc As DropDownList = CType(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblGvVatInc As Label = CType(e.Row.FindControl("lblVATInc"), Label)
            Dim dblGvFreeItem As DropDownList = CType(e.Row.FindControl("cboGvFreeItem"), DropDownList)
            Dim lblFreeItem As Label = CType(e.Row.FindControl("lblFreeItem"), Label)
            ' The saved free-item flag in lblFreeItem has to be Y or N for the selection to match
            ' one of these two items.
            dblGvFreeItem.Items.Add(New ListItem("Y", "Y"))
            dblGvFreeItem.Items.Add(New ListItem("N", "N"))
            dblGvFreeItem.SelectedValue = lblFreeItem.Text

            ' The quantity text is converted to a number for the comparison, so blank or
            ' non-numeric text cannot be compared. A negative quantity marks the line as an item
            ' discount.
            If txtItemQty.Text < 0 Then 'FOr item discount
                ' A discount line has no stock warehouse: the list holds one blank entry, which is
                ' selected, and cannot be changed.
                dblGvWhse.Enabled = False
                dblGvWhse.Items.Add(New ListItem("", ""))
                dblGvWhse.Items.FindByValue("").Selected = True

                Dim dblo As New DataTable
                ' The union adds a blank code, which sorts before any other code, so the tax list
                ' offers an empty first choice followed by active output tax groups.
                strSQL = "(select '' as code) Union " &
                        "(select code from taxgroup where isactive=1 and category='O') Order by Code "

                dblo = bp.GetSQLQuery(strSQL, Session("dbName"))

                dblGvTax.DataSource = dblo
                dblGvTax.DataTextField = "code"
                dblGvTax.DataValueField = "code"
                dblGvTax.DataBind()
                Dim lbltax As Label = CType(e.Row.FindControl("lblTaxCode"), Label)
                Dim taxC As String = lbltax.Text

                ' A saved tax code that is no longer listed is added, so FindByValue finds it.
                If dblGvTax.Items.FindByValue(taxC) Is Nothing Then dblGvTax.Items.Add(New ListItem(taxC, taxC))
                dblGvTax.Items.FindByValue(taxC).Selected = True

                ' Clearing first leaves exactly the two choices, stored as Y and N, whatever the
                ' template held.
                dblGvVatInc.Items.Clear()
                dblGvVatInc.Items.Add(New ListItem("Yes", "Y"))
                dblGvVatInc.Items.Add(New ListItem("No", "N"))
                dblGvVatInc.SelectedValue = lblGvVatInc.Text
            Else
                Dim dblo As New DataTable
                Dim strAccessRights1 As String = ""


                ' The warehouse list is narrowed only when both session flags are "Y". It then
                ' keeps only warehouses in an active warehouse-control group for the logged-in
                ' user name.
                If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then

                    strAccessRights1 = "   and warehousecode in (SELECT l.whsecode " & _
          "                       FROM warehousecontroll l  " & _
          "                       Left Join warehousecontrolh h on l.code=h.code " & _
          "                       Where h.isActive = 1  " & _
          "                       and h.username = '" & EscapeSqlText(Session("usernm")) & "') "

                End If

                ' Codes are upper-cased and warehouses whose name contains "variance" are left
                ' out. Main warehouses come first, then the rest by code.
                strSQL = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1 " & _
                   "   and " & _
                   "(not warehousename like '%variance%' ) " & strAccessRights1 & "Order by isMain desc, warehouseCode "
                dblo = bp.GetSQLQuery(strSQL, Session("dbName"))

                dblGvWhse.DataSource = dblo
                dblGvWhse.DataTextField = "warehouseCode"
                dblGvWhse.DataValueField = "warehouseCode"
                dblGvWhse.DataBind()

                'NEw Start of Code for UDF
                dblo = Nothing
                ' Each field definition for the line table picks its control: validationType N
                ' fills a text box named txtU_ plus aliasID, and V fills a dropdown named cboU_
                ' plus aliasID. Both read column U_ plus aliasID from the bound row.
                dblo = CustomFields(g_TableNameLine)

                For Each drow In dblo.Rows
                    If drow("validationType") = "N" Then

                        Dim txtUserDefined As TextBox = CType(e.Row.FindControl("txtU_" & drow("aliasID")), TextBox)
                        ' DataItem is the row's DataRowView and is available only while the row is
                        ' being bound.
                        txtUserDefined.Text = TryCast(e.Row.DataItem, System.Data.DataRowView).Row.Item("U_" & drow("aliasID")).ToString
                        txtUserDefined.CssClass = "gvTextEdit"

                        ' Data type A gives a single-line box, T a multiline box and N a number
                        ' input. D becomes a date or time input by structuretype, and any other
                        ' structure type falls back to date. Other data types keep the default
                        ' text box.
                        Select Case drow("datatype") 'to add type attribute to textbox
                            Case "A" 'String type  
                                txtUserDefined.TextMode = TextBoxMode.SingleLine
                            Case "T" 'String type  
                                txtUserDefined.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtUserDefined.Attributes.Add("type", "number")
                            Case "D"
                                Select Case drow("structuretype")
                                    Case "D"
                                        txtUserDefined.Attributes.Add("type", "date")
                                    Case "T"
                                        txtUserDefined.Attributes.Add("type", "time")
                                    Case Else  '"" or "Z" datetime type
                                        txtUserDefined.Attributes.Add("type", "date")
                                End Select
                        End Select

                    ElseIf drow("validationType") = "V" Then
                        Dim cboUserDefined As DropDownList = CType(e.Row.FindControl("cboU_" & drow("aliasID")), DropDownList)
                        PopulateDropDownUDF(cboUserDefined, (drow("tableID")), drow("FieldID"))
                        cboUserDefined.SelectedValue = TryCast(e.Row.DataItem, System.Data.DataRowView).Row.Item("U_" & drow("aliasID")).ToString
                        cboUserDefined.CssClass = "gvTextEdit"

                    End If

                Next

                'NEw end of Code for UDF

                Dim selaectedValue As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                ' The saved warehouse is upper-cased to match the upper-cased codes listed above.
                ' It has to be among the warehouses the user's filter allowed for the selection to
                ' match.
                dblGvWhse.SelectedValue = selaectedValue

                dblGvVatInc.Items.Clear()
                dblGvVatInc.Items.Add(New ListItem("Yes", "Y"))
                dblGvVatInc.Items.Add(New ListItem("No", "N"))
                dblGvVatInc.SelectedValue = lblGvVatInc.Text

                Dim dblo2 As New DataTable
                strSQL = "(select '' as code) Union " &
                         "(select code from taxgroup where isactive=1 and category='O') Order by Code "

                dblo2 = bp.GetSQLQuery(strSQL, Session("dbName"))

                dblGvTax.DataSource = dblo2
                dblGvTax.DataTextField = "code"
                dblGvTax.DataValueField = "code"
                dblGvTax.DataBind()
                Dim lbltax As Label = CType(e.Row.FindControl("lblTaxCode"), Label)
                Dim taxC As String = lbltax.Text
                ' This branch adds no missing code, so the saved tax code has to be blank or an
                ' active output tax group.
                dblGvTax.SelectedValue = taxC

                ' lblUom holds the line's unit group entry. "-1" means a manual unit: a free-text
                ' UoM box and an editable pieces-per-unit. Any other value shows the group's units
                ' in the dropdown and locks pieces-per-unit.
                If Trim(lblUom.Text) = "-1" Then
                    TxtUom.Visible = True
                    dblGvUom.Visible = False
                    txtPcsPerUnit.Enabled = True
                Else
                    TxtUom.Visible = False
                    dblGvUom.Visible = True
                    txtPcsPerUnit.Enabled = False
                    Dim dblo1 As New DataTable

                    ' A blank unit (base quantity 1, price 0, sortGrp 0) comes first, then the
                    ' group's units in line order. The price comes from the customer's price list
                    ' for this item in the session branch, and is 0 when the customer, list or
                    ' price is missing. The subquery does not depend on the unit, so every unit in
                    ' the group gets the same price.
                    strSQL = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine) Union " & _
                        "(SELECT UoMCode,         UoMName,         baseQty,          ifnull((SELECT                   ifnull(p.price,0) as price                from Customer c                Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & EscapeSqlText(Session("brcode")) & "' and p.itemcode = '" & EscapeSqlText(ItemCode) & "' " & _
                        "               Where c.code = '" & EscapeSqlText(txtCustomerCode.Text) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " & _
                        "FROM ugp1  " & _
                        "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " & _
                        "where ugp1.ugpEntry = '" & EscapeSqlText(lblUom.Text) & "' " & _
                        ") Order by sortGrp, sortLine "


                    dblo1 = bp.GetSQLQuery(strSQL, Session("dbName"))
                    dblGvUom.Items.Clear()

                    Dim selValue As String = Trim(TxtUom.Text)
                    For Each dr In dblo1.Rows
                        Dim selectedItem As New ListItem
                        selectedItem = New ListItem
                        ' The value packs code, price and base quantity with "<__>" between them.
                        ' For example, code box, price 120 and base quantity 12 give
                        ' "BOX<__>120<__>12", while the visible text is just "BOX".
                        selectedItem.Value = UCase(dr("UoMcode")) & "<__>" & dr("price") & "<__>" & dr("baseQty")

                        selectedItem.Text = UCase(dr("UoMcode"))
                        ' The saved UoM text is rewritten into the same packed form when it
                        ' matches a unit code, ignoring case, so SelectedValue can find it. A
                        ' blank saved UoM matches the blank row and becomes "<__>0<__>1". If no
                        ' unit code matches, the plain text stays unchanged.
                        If UCase(selValue) = UCase(dr("UoMcode")) Then
                            selValue = UCase(selValue) & "<__>" & dr("price") & "<__>" & dr("baseQty")
                        End If

                        dblGvUom.Items.Add(selectedItem)

                    Next
                    dblGvUom.SelectedValue = selValue

                End If
            End If
        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ' On the header row, ShowAndHideDimension sets up the dimension columns of gvList.
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub


    ''' <summary>
    ''' Convert.ToString turns Nothing or DBNull into an empty string. MySqlHelper.EscapeString then
    ''' escapes quotes and backslashes, so the result is only for use inside single-quoted SQL
    ''' literals.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Returns False and sets mMessage at the first required dimension left blank; otherwise it
    ''' returns True and leaves mMessage unchanged. The code boxes are always read from gvRow, not
    ''' from the rows of gv.
    ''' </summary>
    Public Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim strD1 As String = ""
        Dim strD2 As String = ""
        Dim strD3 As String = ""
        Dim strD4 As String = ""
        Dim strD5 As String = ""
        Dim strTitleD1 As String = ""
        Dim strTitleD2 As String = ""
        Dim strTitleD3 As String = ""
        Dim strTitleD4 As String = ""
        Dim strTitleD5 As String = ""

        Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' Nulls become 0 and '' so every row gives a string flag and title; a dimension counts as
        ' active only when its flag equals "1".
        strSQL = "Select dimName, " & _
                 "      ifnull(dimActive,0) as dimActive, " & _
                 "      ifnull(DimDesc,'') as DimDesc " & _
                 "From dimension Order by dimcode "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        ' Rows with other names are ignored. A dimension with no row keeps an empty flag and is
        ' never required.
        For Each drow In dt.Rows
            Select Case drow("dimName")
                Case "Dimension 1"
                    strD1 = drow("dimActive")
                    strTitleD1 = drow("DimDesc")
                Case "Dimension 2"
                    strD2 = drow("dimActive")
                    strTitleD2 = drow("DimDesc")
                Case "Dimension 3"
                    strD3 = drow("dimActive")
                    strTitleD3 = drow("DimDesc")
                Case "Dimension 4"
                    strD4 = drow("dimActive")
                    strTitleD4 = drow("DimDesc")
                Case "Dimension 5"
                    strD5 = drow("dimActive")
                    strTitleD5 = drow("DimDesc")
                Case Else
            End Select
        Next

        ' Exit For ends the loop after its first pass, so the column checks run at most once. If
        ' gv has no rows, they do not run and True is returned.
        For Each gvList As GridViewRow In gv.Rows

            ' A dimension is checked only when a column's header text is exactly "Dimension 1" to
            ' "Dimension 5", and columns are checked in grid order. For example, if Dimension 2 is
            ' active with description "Cost Center" and txtOcrCode2 holds only spaces, the message
            ' becomes "Kindly choose an entry for Cost Center." and False is returned.
            For intLp As Integer = 0 To gv.Columns.Count - 1
                Dim cn As String = gv.Columns(intLp).HeaderText
                Select Case cn
                    Case "Dimension 1"
                        If strD1 = "1" Then
                            If Trim(txtOcrCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & strTitleD1 & "."
                                Return False
                            End If
                        End If

                    Case "Dimension 2"
                        If strD2 = "1" Then
                            If Trim(txtOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & strTitleD2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If strD3 = "1" Then
                            If Trim(txtOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & strTitleD3 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If strD4 = "1" Then
                            If Trim(txtOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & strTitleD4 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If strD5 = "1" Then
                            If Trim(txtOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & strTitleD5 & "."
                                Return False
                            End If
                        End If
                End Select

            Next

            Exit For
        Next


        Return True
    End Function

End Class
