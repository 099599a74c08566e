' Fills each purchase-order line row of a GridView as it is data-bound, and checks that a line has
' entries for its required dimensions. OnRowDataBound loads the warehouse, tax code, VAT-included,
' user-defined field and unit-of-measure controls for each data row. Each list comes from a query
' run through BasePage.GetSQLQuery against the session database, and the row's stored value is
' then selected in it. Text from the session, the row or the page enters those queries as quoted
' literals through SqlText. ValidateDimension reads which of five dimensions are active and
' reports the first blank required one through its ByRef message.
Imports VBDBHelper.DBHelper
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Turns Nothing into an empty string and escapes the rest with MySqlHelper.EscapeString, so
    ''' the result can sit between single quotes in the SQL built below.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Dim mText As String = If(value Is Nothing, "", value.ToString())
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(mText)
    End Function

    ''' <summary>
    ''' Runs once per GridView row. Header rows only get column hiding and dimension handling; data
    ''' rows get their controls filled and selected. A negative quantity takes a reduced path with
    ''' no user-defined fields and no UoM list.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        Dim mTable As New DataTable
        Dim bp As New BasePage
        Dim mStrSQL As String = ""

        ' The same cell 12 is hidden in the header and in every data row, so header and body
        ' columns stay aligned whenever the database name contains that substring.
        If e.Row.RowType = DataControlRowType.Header Then
            If Session("dbname").ToString.IndexOf("dorretix") > -1 Then
                e.Row.Cells(12).Visible = False  'taxcode
            End If
        End If

        If e.Row.RowType = DataControlRowType.DataRow Then

            If Session("dbname").ToString.IndexOf("dorretix") > -1 Then
                e.Row.Cells(12).Visible = False  'taxcode
            End If

            Dim lnkRemove As LinkButton = DirectCast(e.Row.FindControl("lnkDelete"), LinkButton)
            ' The client function receives the link's UniqueID, and its return value is passed
            ' back, so a false result cancels the delete postback.
            lnkRemove.OnClientClick = "return confirmLineDelete(this,'" & lnkRemove.UniqueID & "');"

            Dim itemqty As TextBox = DirectCast(e.Row.FindControl("txtItemQty"), TextBox)
            Dim cboWarehouse As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim cboTaxCode As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim cboUom As DropDownList = DirectCast(e.Row.FindControl("cboGvUom"), DropDownList)
            ' The item code is read from the rendered text of cell 1 and used only in the UoM
            ' price lookup.
            Dim mItemCode As String = e.Row.Cells(1).Text

            Dim lblUOM As Label = DirectCast(e.Row.FindControl("lblUOM"), Label)
            Dim txtUOM As TextBox = DirectCast(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = DirectCast(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnit As TextBox = DirectCast(e.Row.FindControl("txtItemsPerUnit"), TextBox)
            Dim cboVATInc As DropDownList = DirectCast(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATInc As Label = DirectCast(e.Row.FindControl("lblVATInc"), Label)

            ' For a negative quantity the warehouse list is disabled and shows a single selected
            ' blank entry, while tax code and VAT-included stay selectable.
            If itemqty.Text < 0 Then
                cboWarehouse.Enabled = False
                cboWarehouse.Items.Add(New ListItem("", ""))
                cboWarehouse.Items.FindByValue("").Selected = True

                Dim dtTempTaxGroup As New DataTable
                ' The unioned one-row select adds a blank code, so a line may keep an empty tax
                ' code. Only active input-category tax groups are listed, ordered by code.
                mStrSQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='I') Order by Code "
                dtTempTaxGroup = bp.GetSQLQuery(mStrSQL, Session("dbName"))

                cboTaxCode.DataSource = dtTempTaxGroup
                cboTaxCode.DataTextField = "code"
                cboTaxCode.DataValueField = "code"
                cboTaxCode.DataBind()

                Dim mTaxCode As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' FindByValue returns Nothing when the stored tax code is not in the list, so an
                ' inactive or unknown code is added to it.
                If cboTaxCode.Items.FindByValue(mTaxCode) Is Nothing Then cboTaxCode.Items.Add(New ListItem(mTaxCode, mTaxCode))
                cboTaxCode.Items.FindByValue(mTaxCode).Selected = True

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                ' The label holds the stored flag, which must be "Y" or "N" to match one of the
                ' two items.
                cboVATInc.SelectedValue = lblVATInc.Text
            Else

                Dim dtCustomFields As New DataTable
                dtCustomFields = Nothing
                ' Each row of CustomFields describes one user-defined line field. Its aliasID
                ' names both the control (txtU_ or cboU_ prefix) and the data column (U_ prefix)
                ' read from the row's DataRowView.
                dtCustomFields = CustomFields(g_TableNameLine)
                For Each dr In dtCustomFields.Rows
                    ' Validation type "N" uses a free-entry textbox, and "V" uses a dropdown of
                    ' allowed values. Any other type leaves its control untouched.
                    Select Case dr("validationType")
                        Case "N"
                            Dim mUserDefinedFields As TextBox = DirectCast(e.Row.FindControl("txtU_" & dr("aliasID")), TextBox)
                            mUserDefinedFields.Text = TryCast(e.Row.DataItem, DataRowView).Row("U_" & dr("aliasID")).ToString
                            mUserDefinedFields.CssClass = "gvTextEdit"
                            Select Case dr("datatype")
                                Case "A" : mUserDefinedFields.TextMode = TextBoxMode.SingleLine
                                Case "T" : mUserDefinedFields.TextMode = TextBoxMode.MultiLine
                                ' Setting the HTML type attribute makes the browser render a
                                ' number, date or time input. The server-side TextMode stays at
                                ' its default for these cases.
                                Case "N" : mUserDefinedFields.Attributes.Add("type", "number")
                                Case "D"
                                    Select Case dr("structuretype")
                                        Case "D" : mUserDefinedFields.Attributes.Add("type", "date")
                                        Case "T" : mUserDefinedFields.Attributes.Add("type", "time")
                                        ' Date fields with a structure type other than "T" fall
                                        ' back to a date input.
                                        Case Else : mUserDefinedFields.Attributes.Add("type", "date")
                                    End Select
                            End Select
                        Case "V"
                            Dim cbouserDefinedCodes As DropDownList = DirectCast(e.Row.FindControl("cboU_" & dr("aliasID")), DropDownList)
                            ' The dropdown is filled before SelectedValue is set, because the
                            ' stored value has to be among its items.
                            PopulateDropDownUDF(cbouserDefinedCodes, dr("tableID"), dr("FieldID"))
                            cbouserDefinedCodes.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row("U_" & dr("aliasID")).ToString
                            cbouserDefinedCodes.CssClass = "gvTextEdit"
                    End Select
                Next

                Dim mWarehouseCode As String = ""
                ' When both session flags are "Y", the warehouse list is limited to warehouses
                ' listed under the user's active warehouse-control headers.
                If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
                    mWarehouseCode = "   and warehousecode in (SELECT l.whsecode" & _
                                     "                        FROM warehousecontroll l " & _
                                     "                        Left Join warehousecontrolh h on l.code=h.code " & _
                                     "                        Where h.isActive = 1 " & _
                                     "                         and h.username = '" & SqlText(Session("usernm")) & "') "
                End If

                ' Codes are uppercased and variance warehouses are left out. The main warehouse
                ' sorts first, then the rest by code.
                mStrSQL = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1 " & _
            "   and (not warehousename like '%variance%' ) " & mWarehouseCode & _
            "Order by isMain desc, warehouseCode "
                mTable = bp.GetSQLQuery(mStrSQL, Session("dbName"))
                cboWarehouse.DataSource = mTable
                cboWarehouse.DataTextField = "warehouseCode"
                cboWarehouse.DataValueField = "warehouseCode"
                cboWarehouse.DataBind()

                Dim mWrhse As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                ' The stored code is uppercased to match the list values. If the filters exclude
                ' it, it is appended so SelectedValue does not fail.
                If cboWarehouse.Items.FindByValue(mWrhse) Is Nothing Then cboWarehouse.Items.Add(New ListItem(mWrhse, mWrhse))
                cboWarehouse.SelectedValue = mWrhse

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

                Dim dtTempTaxGroup As New DataTable
                mStrSQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='I') Order by Code "
                dtTempTaxGroup = bp.GetSQLQuery(mStrSQL, Session("dbName"))

                cboTaxCode.DataSource = dtTempTaxGroup
                cboTaxCode.DataTextField = "code"
                cboTaxCode.DataValueField = "code"
                cboTaxCode.DataBind()

                Dim mTaxCode As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' SelectedValue throws when the value is absent from a filled list, so a stored
                ' tax code that is not an active input tax group is added to it.
                If cboTaxCode.Items.FindByValue(mTaxCode) Is Nothing Then cboTaxCode.Items.Add(New ListItem(mTaxCode, mTaxCode))
                cboTaxCode.SelectedValue = mTaxCode

                ' A UoM label of "-1" means free-text units: the textbox shows and items-per-unit
                ' is editable. Any other value is a UoM group entry whose units fill the dropdown,
                ' and items-per-unit is locked.
                If Trim(lblUOM.Text) = "-1" Then
                    txtUOM.Visible = True
                    cboUom.Visible = False
                    txtItemsPerUnit.Enabled = True
                Else
                    txtUOM.Visible = False
                    cboUom.Visible = True
                    txtItemsPerUnit.Enabled = False
                    Dim mSQLUoM As String
                    Dim mTableUom As New DataTable

                    ' The first select adds a blank unit with baseQty 1 and price 0, sorted first
                    ' through sortGrp 0. The group's units follow in ugp1 lineNum order. Every
                    ' unit gets the same price: the item's price at the session branch on the
                    ' vendor's price list, or 0 when there is none.
                    mSQLUoM = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine) Union " & _
                                    "(SELECT UoMCode, " & _
                                    "        UoMName, " & _
                                    "        baseQty, " & _
                                    "         ifnull((SELECT " & _
                                    "                  ifnull(p.price,0) as price " & _
                                    "               from vendor c " & _
                                    "               Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & SqlText(Session("brcode")) & "' and p.itemcode = '" & SqlText(mItemCode) & "' " & _
                                    "               Where c.code = '" & SqlText(txtVendorCode.Text) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " & _
                                    "FROM ugp1  " & _
                                    "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " & _
                                    "where ugp1.ugpEntry = '" & SqlText(lblUOM.Text) & "' " & _
                                    ") Order by sortGrp, sortLine "
                    mTableUom = bp.GetSQLQuery(mSQLUoM, Session("dbName"))
                    cboUom.Items.Clear()
                    ' Starts as the typed unit and is rewritten to the full packed value once a
                    ' row's code matches it, ignoring case.
                    Dim mUomValue As String = Trim(txtUOM.Text)
                    For Each drUom In mTableUom.Rows
                        Dim lstItem As New ListItem
                        lstItem = New ListItem
                        ' The value packs code, price and baseQty with "<__>" between them, so one
                        ' selection carries all three. For example, box at 12.5 with baseQty 10
                        ' gives "BOX<__>12.5<__>10".
                        lstItem.Value = UCase(drUom("UoMcode")) & "<__>" & drUom("price") & "<__>" & drUom("baseQty")
                        lstItem.Text = UCase(drUom("UoMcode"))
                        If UCase(mUomValue) = UCase(drUom("UoMcode")) Then
                            mUomValue = UCase(mUomValue) & "<__>" & drUom("price") & "<__>" & drUom("baseQty")   'Set the Uom Value
                        End If
                        cboUom.Items.Add(lstItem)
                    Next
                    ' An empty txtUOM matches the blank first row, so it selects "<__>0<__>1".
                    cboUom.SelectedValue = mUomValue
                End If

            End If


        End If

        ' Runs after the data-row block, so only header rows reach ShowAndHideDimension with
        ' gvList.
        If e.Row.RowType = DataControlRowType.Header Then
            ShowAndHideDimension(e.Row, gvList)
        End If

    End Sub

    ''' <summary>
    ''' Returns False and sets mMessage at the first active dimension whose textbox in gvRow is
    ''' blank, checking columns in grid order. Otherwise it returns True.
    ''' </summary>
    Public Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim mTable As New DataTable
        Dim bp As New BasePage
        Dim mStrSQL As String = ""
        Dim mActiveD1 As String = ""
        Dim mActiveD2 As String = ""
        Dim mActiveD3 As String = ""
        Dim mActiveD4 As String = ""
        Dim mActiveD5 As String = ""
        Dim mDimD1 As String = ""
        Dim mDimD2 As String = ""
        Dim mDimD3 As String = ""
        Dim mDimD4 As String = ""
        Dim mDimD5 As String = ""

        ' All five textboxes are looked up from gvRow's first cell. The checks below read these
        ' controls, not the loop's row variable.
        Dim mDimension1 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim mDimension2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim mDimension3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim mDimension4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim mDimension5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        mStrSQL = "Select dimName, " & _
                    "      ifnull(dimActive,0) as dimActive, " & _
                    "      ifnull(DimDesc,'') as DimDesc " & _
                    "From dimension " & _
                    "Order by dimcode "
        mTable = bp.GetSQLQuery(mStrSQL, Session("dbName"))
        ' Dimensions are matched by exact name. A name missing from the table leaves its active
        ' flag empty, so that dimension is never required.
        For Each dr In mTable.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    mActiveD1 = dr("dimActive")
                    mDimD1 = dr("DimDesc")
                Case "Dimension 2"
                    mActiveD2 = dr("dimActive")
                    mDimD2 = dr("DimDesc")
                Case "Dimension 3"
                    mActiveD3 = dr("dimActive")
                    mDimD3 = dr("DimDesc")
                Case "Dimension 4"
                    mActiveD4 = dr("dimActive")
                    mDimD4 = dr("DimDesc")
                Case "Dimension 5"
                    mActiveD5 = dr("dimActive")
                    mDimD5 = dr("DimDesc")
            End Select
        Next

        ' Only grid columns whose header text is exactly "Dimension 1" to "Dimension 5" are
        ' checked, and only when that dimension's flag reads "1".
        For Each row As GridViewRow In gv.Rows
            For i As Integer = 0 To gv.Columns.Count - 1
                Select Case gv.Columns(i).HeaderText
                    Case "Dimension 1"
                        If mActiveD1 = "1" Then
                            If Trim(mDimension1.Text) = "" Then
                                ' The message uses the dimension's description, which is empty
                                ' when DimDesc is null.
                                mMessage = "Kindly choose an entry for " & mDimD1 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If mActiveD2 = "1" Then
                            If Trim(mDimension2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimD2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If mActiveD3 = "1" Then
                            If Trim(mDimension3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimD3 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If mActiveD4 = "1" Then
                            If Trim(mDimension4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimD4 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If mActiveD5 = "1" Then
                            If Trim(mDimension5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimD5 & "."
                                Return False
                            End If
                        End If
                End Select
            Next
            ' Exit For ends the row loop after its first pass, so the column checks run once. If
            ' gv has no rows they never run, and the function returns True.
            Exit For
        Next
        Return True
    End Function

End Class
