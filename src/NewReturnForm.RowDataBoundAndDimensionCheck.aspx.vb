' Fills each row of the return-line GridView with its lookup lists and settings, and fits the
' dimension columns to the dimension table. OnRowDataBound binds the reason and warehouse lists
' for every data row. It sets up the custom-field controls and builds either a free-text UOM or a
' UOM list whose values carry price and base quantity. For the header row it calls
' ShowAndHideDimension, which relabels active dimension columns and hides inactive ones.
' ValidateDimension reads the same dimension settings and reports the first active dimension left
' blank. Every query runs against the database named in Session("dbName").
Imports System.Web.UI  'For page
Imports System.Web.UI.WebControls 'For gridview
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Web
Imports System
Imports System.Web.UI.WebControls.Image
Imports System.IO.Directory
Imports System.Web.UI.Page
Imports System.Web.UI.ScriptManager
Imports System.Data
Imports System.Web.Mail
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

#Region "S A P"
    ''' <summary>
    ''' Runs once for each row as the grid binds. Each data row re-runs the reason, warehouse and
    ''' custom-field lookups, plus the UOM query when the row has a UOM group, so the number of
    ''' queries grows with the row count.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)

        Dim dt As New DataTable
        Dim dt2 As DataTable
        Dim cls As New BasePage
        Dim str As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim txtItemQty As TextBox = CType(e.Row.FindControl("txtItemQty"), TextBox)
            Dim CboReturnReason As DropDownList = CType(e.Row.FindControl("cboGvReason"), DropDownList)
            Dim CboGvWarehouse As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim lblGvReason As Label = CType(e.Row.FindControl("lblGvReason"), Label)

            Dim cboGvUom As DropDownList = CType(e.Row.FindControl("cboGvUom"), DropDownList)
            Dim ItemCode As String = e.Row.Cells(1).Text
            Dim lblUOM As Label = CType(e.Row.FindControl("lblUOM"), Label)
            Dim txtUOM As TextBox = CType(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = CType(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnit As TextBox = CType(e.Row.FindControl("txtItemsPerUnit"), TextBox)


            ' The reason code serves as both text and value. The saved reason in lblGvReason is
            ' selected only when it is in the list, because setting SelectedValue to an unknown
            ' value throws on a bound DropDownList.
            str = "select code,name from RetClosing Order by name "
            dt = cls.GetSQLQuery(str, Session("dbName"))
            CboReturnReason.DataSource = dt
            CboReturnReason.DataTextField = "code"
            CboReturnReason.DataValueField = "code"
            CboReturnReason.DataBind()
            If CboReturnReason.Items.FindByValue(lblGvReason.Text) IsNot Nothing Then
                CboReturnReason.SelectedValue = lblGvReason.Text
            End If

            dt2 = New DataTable
            ' Lists only active warehouses whose name does not contain "variance". Main warehouses
            ' come first (isMain desc), then the rest by code, and all codes are upper-cased.
            str = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1    and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
            dt2 = cls.GetSQLQuery(str, Session("dbName"))
            CboGvWarehouse.DataSource = dt2
            CboGvWarehouse.DataTextField = "warehouseCode"
            CboGvWarehouse.DataValueField = "warehouseCode"
            CboGvWarehouse.DataBind()

            dt2 = Nothing
            ' Each row returned by CustomFields describes one user-defined line field. The row's
            ' value is read from the bound column named "U_" plus aliasID, so the data source must
            ' have that column for every field listed.
            dt2 = Me.CustomFields(g_TableNameLine)

            For Each dr In dt2.Rows

                Dim validationType As Object = dr("validationType")
                ' "N" fields use a text box named txtU_ plus aliasID, and "V" fields use a
                ' dropdown named cboU_ plus aliasID. Fields with any other validationType are left
                ' untouched.
                If validationType = "N" Then
                    Dim txtU As TextBox = CType(e.Row.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtU.Text = (TryCast(e.Row.DataItem, DataRowView).Row("U_" & dr("aliasID")).ToString)
                    txtU.CssClass = "gvTextEdit"

                    ' datatype picks the input kind: "A" gives a single-line box and "T" a
                    ' multi-line box. "N" gives an HTML number input, and "D" gives a date or time
                    ' input by structuretype, defaulting to date.
                    Select Case dr("datatype")
                        Case "A"
                            txtU.TextMode = TextBoxMode.SingleLine

                        Case "T"
                            txtU.TextMode = TextBoxMode.MultiLine

                        Case "N"
                            txtU.Attributes.Add("type", "number")
                        Case "D"

                            Select Case dr("structuretype")
                                Case "D"
                                    txtU.Attributes.Add("type", "date")
                                Case "T"
                                    txtU.Attributes.Add("type", "time")
                                Case Else
                                    txtU.Attributes.Add("type", "date")
                            End Select
                    End Select

                ElseIf validationType = "V" Then
                    Dim cboU As DropDownList = CType(e.Row.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    ' The dropdown is filled from the field's tableID and FieldID before the row's
                    ' stored value is selected.
                    Me.PopulateDropDownUDF(cboU, dr("tableID"), dr("FieldID"))
                    cboU.SelectedValue = (TryCast(e.Row.DataItem, DataRowView).Row("U_" & dr("aliasID")).ToString)
                    cboU.CssClass = "gvTextEdit"
                End If


            Next

            ' Upper-cased to match the upper-cased codes the warehouse query returns. A code the
            ' list leaves out is added, so the line keeps its warehouse.
            Dim cboWrhse As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
            If CboGvWarehouse.Items.FindByValue(cboWrhse) Is Nothing Then CboGvWarehouse.Items.Add(New ListItem(cboWrhse, cboWrhse))
            CboGvWarehouse.SelectedValue = cboWrhse

            ' lblUOM holds the item's UOM group entry, and "-1" means the item has no group. In
            ' that case the UOM is typed freely and items per unit stays editable. Otherwise the
            ' UOM comes from the group list and items per unit is locked.
            If Trim(lblUOM.Text) = "-1" Then
                txtUOM.Visible = True 'could be not needed
                cboGvUom.Visible = False 'could be not needed
                txtItemsPerUnit.Enabled = True

            Else
                txtUOM.Visible = False
                cboGvUom.Visible = True
                txtItemsPerUnit.Enabled = False


                Dim dt3 As DataTable

                dt3 = New DataTable
                ' A blank entry (baseQty 1, price 0, sortGrp 0) is unioned with the group's units.
                ' Each unit gets this item's price from the customer's price list for the session
                ' branch, or 0 when there is no match. Sorting by sortGrp and then sortLine keeps
                ' the blank entry first and the units in group line order. Values from outside the
                ' query are passed through MySqlHelper.EscapeString.
                str = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine)" _
                    & " Union " _
                    & "(SELECT UoMCode, " _
                    & "        UoMName, " _
                    & "        baseQty, " _
                    & "         ifnull((SELECT   " _
                    & "                  ifnull(p.price,0) as price " _
                    & "               from Customer c " _
                    & "               Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "' and p.itemcode = '" & MySqlHelper.EscapeString(ItemCode) & "' " _
                    & "               Where c.code = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " _
                    & "FROM ugp1  " _
                    & "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " _
                    & "where ugp1.ugpEntry = '" & MySqlHelper.EscapeString(lblUOM.Text) & "' " _
                    & ") Order by sortGrp, sortLine "


                dt3 = cls.GetSQLQuery(str, Session("dbName"))
                cboGvUom.Items.Clear()


                Dim selectedUOM As String = Trim(txtUOM.Text)
                ' Each item's value joins the upper-cased code, price and base quantity with
                ' "<__>", while its text shows only the code. For example, a code "box" priced
                ' 12.5 with base 24 gets the value "BOX<__>12.5<__>24".
                For Each row As Object In dt3.Rows
                    Dim cboItem As New ListItem()
                    cboItem = New ListItem
                    cboItem.Value = UCase(row("UoMcode")) & "<__>" & row("price") & "<__>" & row("baseQty")
                    cboItem.Text = UCase(row("UoMcode"))

                    ' The saved UOM text is compared case-insensitively and rewritten into the
                    ' packed form, so SelectedValue can find it. For example, an empty txtUOM
                    ' matches the blank entry and becomes "<__>0<__>1".
                    If UCase(selectedUOM) = UCase(row("UoMcode")) Then
                        selectedUOM = UCase(selectedUOM) & "<__>" & row("price") & "<__>" & row("baseQty")
                    End If
                    cboGvUom.Items.Add(cboItem)
                Next
                cboGvUom.SelectedValue = selectedUOM

            End If

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ShowAndHideDimension(e.Row, Me.gvList)
        End If
    End Sub
#End Region


#Region "P U B L I C    P R O C E D U R E S && F U N C T I O N S    "
    ''' <summary>
    ''' Returns True when every active dimension has a non-blank code in gvRow's text boxes.
    ''' Otherwise it sets mMessage using the first blank dimension's description and returns False.
    ''' Dimensions are checked in the grid's column order, and only those with a column headed
    ''' "Dimension N" are checked.
    ''' </summary>
    Public Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean

        Dim dt As New DataTable
        Dim cls As New BasePage
        Dim str As String = ""

        Dim dim1 As String = ""
        Dim dim2 As String = ""
        Dim dim3 As String = ""
        Dim dim4 As String = ""
        Dim dim5 As String = ""

        Dim dim1Name As String = ""
        Dim dim2Name As String = ""
        Dim dim3Name As String = ""
        Dim dim4Name As String = ""
        Dim dim5Name As String = ""


        ' The five code boxes are looked up by ID inside gvRow. Every check below reads these
        ' boxes, not the rows of gv.
        Dim txtOcrCode1 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)


        ' Null dimActive becomes 0 and a null description becomes an empty string. A dimension
        ' absent from the table keeps an empty dimN, so it counts as inactive.
        str = "Select dimName, " _
            & "      ifnull(dimActive,0) as dimActive, " _
            & "      ifnull(DimDesc,'') as DimDesc " _
            & "From dimension Order by dimcode "

        dt = cls.GetSQLQuery(str, Session("dbName"))

        ' Only names "Dimension 1" to "Dimension 5" are kept, and any other dimName is ignored.
        ' dimActive is stored as a string, so the checks compare it with "1".
        For Each dr In dt.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    dim1 = dr("dimActive")
                    dim1Name = dr("DimDesc")
                Case "Dimension 2"
                    dim2 = dr("dimActive")
                    dim2Name = dr("DimDesc")
                Case "Dimension 3"
                    dim3 = dr("dimActive")
                    dim3Name = dr("DimDesc")
                Case "Dimension 4"
                    dim4 = dr("dimActive")
                    dim4Name = dr("DimDesc")
                Case "Dimension 5"
                    dim5 = dr("dimActive")
                    dim5Name = dr("DimDesc")
            End Select
        Next


        ' The row loop ends after its first pass (Exit For), so gv contributes only its column
        ' headers. When gv has no rows, the body never runs and the function returns True.
        For Each row As GridViewRow In gv.Rows
            Dim gvcount As Integer = 0
            For gvcount = 0 To gv.Columns.Count - 1

                ' This matches the column's HeaderText from the grid definition. That text stays
                ' "Dimension N" even after ShowAndHideDimension puts a description in the header
                ' cell, because only the cell's text is changed.
                Select Case gv.Columns(gvcount).HeaderText

                    Case "Dimension 1"
                        If dim1 = "1" Then
                            If Not Trim(txtOcrCode1.Text) = "" Then

                            Else
                                mMessage = "Kindly choose an entry for " & dim1Name & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If dim2 = "1" Then
                            If Not Trim(txtOcrCode2.Text) = "" Then

                            Else
                                mMessage = "Kindly choose an entry for " & dim2Name & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If dim3 = "1" Then
                            If Not Trim(txtOcrCode3.Text) = "" Then

                            Else
                                mMessage = "Kindly choose an entry for " & dim3Name & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If dim4 = "1" Then
                            If Not Trim(txtOcrCode4.Text) = "" Then

                            Else
                                mMessage = "Kindly choose an entry for " & dim4Name & "."
                                Return False
                            End If
                        End If

                    Case "Dimension 5"
                        If dim5 = "1" Then
                            If Not Trim(txtOcrCode5.Text) = "" Then

                            Else
                                mMessage = "Kindly choose an entry for " & dim5Name & "."
                                Return False
                            End If
                        End If
                End Select

            Next
            Exit For

        Next

        Return True

    End Function

    ''' <summary>
    ''' For a header row, shows each active dimension's description as its header text and hides the
    ''' column of each inactive dimension. It reads the same dimension settings as
    ''' ValidateDimension.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)

        Dim dt As New DataTable
        Dim cls As New BasePage
        Dim str As String = ""

        Dim dim1 As String = ""
        Dim dim2 As String = ""
        Dim dim3 As String = ""
        Dim dim4 As String = ""
        Dim dim5 As String = ""

        Dim dim1Name As String = ""
        Dim dim2Name As String = ""
        Dim dim3Name As String = ""
        Dim dim4Name As String = ""
        Dim dim5Name As String = ""


        ' The same lookup as in ValidateDimension: a null dimActive becomes 0 and a null
        ' description becomes an empty string. A dimension missing from the table leaves dimN
        ' empty and is treated as inactive.
        str = "Select dimName, " _
            & "      ifnull(dimActive,0) as dimActive, " _
            & "      ifnull(DimDesc,'') as DimDesc " _
            & "From dimension Order by dimcode "

        dt = cls.GetSQLQuery(str, Session("dbName"))

        ' Maps each "Dimension N" row to its active flag and description, ignoring any other
        ' names.
        For Each dr In dt.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    dim1 = dr("dimActive")
                    dim1Name = dr("DimDesc")
                Case "Dimension 2"
                    dim2 = dr("dimActive")
                    dim2Name = dr("DimDesc")
                Case "Dimension 3"
                    dim3 = dr("dimActive")
                    dim3Name = dr("DimDesc")
                Case "Dimension 4"
                    dim4 = dr("dimActive")
                    dim4Name = dr("DimDesc")
                Case "Dimension 5"
                    dim5 = dr("dimActive")
                    dim5Name = dr("DimDesc")
            End Select
        Next


        ' gvcount counts header cells and is used as an index into gv.Columns. This relies on each
        ' header cell standing for the column at the same position.
        Dim gvcount As Integer = 0
        For Each gvr As DataControlFieldCell In gvRow.Cells
            ' Matches the header cell's current text. A cell already relabeled with a description
            ' no longer matches "Dimension N" on a later pass.
            Select Case gvr.Text


                Case "Dimension 1"
                    If dim1 = "1" Then
                        gvr.Text = dim1Name
                    Else
                        ' Setting Visible on the column, not the cell, hides that dimension for
                        ' the whole grid, data rows included.
                        gv.Columns(gvcount).Visible = False

                    End If
                Case "Dimension 2"
                    If dim2 = "1" Then
                        gvr.Text = dim2Name
                    Else
                        gv.Columns(gvcount).Visible = False
                    End If
                Case "Dimension 3"
                    If dim3 = "1" Then
                        gvr.Text = dim3Name
                    Else
                        gv.Columns(gvcount).Visible = False

                    End If
                Case "Dimension 4"
                    If dim4 = "1" Then
                        gvr.Text = dim4Name
                    Else
                        gv.Columns(gvcount).Visible = False
                    End If

                Case "Dimension 5"
                    If dim5 = "1" Then
                        gvr.Text = dim5Name
                    Else
                        gv.Columns(gvcount).Visible = False
                    End If


            End Select
            ' Advances for every cell, matched or not, so the index stays in step with the column
            ' positions.
            gvcount = gvcount + 1
        Next


    End Sub


#End Region


End Class
