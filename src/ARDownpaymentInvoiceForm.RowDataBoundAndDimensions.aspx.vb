' Fills the editable controls in each data row of the line grid, and relabels or hides dimension
' columns in its header row. OnRowDataBound handles data rows: it queries warehouses and output
' tax groups through a BasePage instance and binds them to the row's drop-downs. It builds
' custom-field editors from CustomFields(g_TableNameLine) and selects each control's value from
' labels in the same row. For the header row it calls ShowAndHideDimension, which reads the
' dimension table and matches header cell text against "Dimension 1" through "Dimension 5". The
' warehouse and tax queries run again for every data row bound.
Imports System.Data
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Runs once per grid row; only DataRow and Header row types are handled, so footer and pager
    ''' rows pass through untouched.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dtcustomfields As New DataTable
        Dim vb As New BasePage
        Dim varFullSQL As String = ""
        With vb
            If e.Row.RowType = DataControlRowType.DataRow Then

                Dim cboGvWarehouse As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
                Dim dtWarehouse As New DataTable
                Dim cboGvWtax As DropDownList = DirectCast(e.Row.FindControl("cboGvWtax"), DropDownList)
                Dim lblGvWtax As Label = DirectCast(e.Row.FindControl("lblGvWtax"), Label)
                Dim cboVATInc As DropDownList = DirectCast(e.Row.FindControl("cboVATInc"), DropDownList)
                Dim lblVATInc As Label = DirectCast(e.Row.FindControl("lblVATInc"), Label)

                ' Leaves out warehouses whose name contains "variance"; sorting by isMain
                ' descending puts the main warehouse at the top of the list.
                varFullSQL = "select warehouseCode from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
                dtWarehouse = .GetSQLQuery(varFullSQL, Session("dbName"))
                cboGvWarehouse.DataSource = dtWarehouse
                cboGvWarehouse.DataTextField = "warehouseCode"
                cboGvWarehouse.DataValueField = "warehouseCode"
                cboGvWarehouse.DataBind()
                dtWarehouse = Nothing

                ' dtWarehouse is reused to hold the custom-field definitions for the line table.
                ' Each definition's validationType picks the editor: "N" is a free text box and
                ' "V" is a drop-down of valid values. Definitions of any other type get no
                ' handling here.
                dtWarehouse = CustomFields(g_TableNameLine) 'R16092001
                For Each drI As Object In dtWarehouse.Rows
                    Select Case drI("validationType")
                        Case "N"
                            ' The row template must contain a control with ID "txtU_" plus the
                            ' aliasID; otherwise lb is Nothing and the next line fails. The value
                            ' is read from column "U_" plus the aliasID of the bound DataRowView.
                            Dim lb As TextBox = DirectCast(e.Row.FindControl("txtU_" & drI("aliasID")), TextBox)
                            lb.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & drI("aliasID")).ToString()
                            lb.CssClass = "gvTextEdit"
                            ' The datatype sets the input: A is single-line, T is multiline, and N
                            ' renders as an HTML number input. D becomes a date or time input by
                            ' structuretype, falling back to date. Any other datatype keeps the
                            ' template's settings.
                            Select Case drI("datatype")
                                Case "A"
                                    lb.TextMode = TextBoxMode.SingleLine
                                Case "T"
                                    lb.TextMode = TextBoxMode.MultiLine
                                Case "N"
                                    lb.Attributes.Add("type", "number")
                                Case "D"
                                    Select Case drI("structuretype")
                                        Case "D"
                                            lb.Attributes.Add("type", "date")
                                        Case "T"
                                            lb.Attributes.Add("type", "time")
                                        Case Else
                                            lb.Attributes.Add("type", "date")
                                    End Select
                            End Select
                        Case "V"
                            Dim ddl As DropDownList = DirectCast(e.Row.FindControl("cboU_" & drI("aliasID")), DropDownList)
                            ' The list is filled before SelectedValue is set, because a value that
                            ' is not among the items is rejected.
                            Call PopulateDropDownUDF(ddl, drI("tableID"), drI("FieldID"))
                            ddl.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & drI("aliasID")).ToString()
                            ddl.CssClass = "gvTextEdit"
                    End Select
                Next
                ' lblWrhse carries the warehouse already stored on the line.
                Dim sWarehouse As String = DirectCast(e.Row.FindControl("lblWrhse"), Label).Text
                ' The warehouse is selected only after binding; a line's warehouse that is not
                ' in the list (inactive or a "variance" one) is added so it can be kept.
                If cboGvWarehouse.Items.FindByValue(sWarehouse) Is Nothing Then
                    cboGvWarehouse.Items.Add(New ListItem(sWarehouse, sWarehouse))
                End If
                cboGvWarehouse.SelectedValue = sWarehouse

                Dim cboGvTaxCode As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)
                Dim dt As New DataTable
                ' The union adds one blank code, and ordering by code places that blank first.
                varFullSQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by code "
                dt = .GetSQLQuery(varFullSQL, Session("dbName"))
                cboGvTaxCode.DataSource = dt
                cboGvTaxCode.DataTextField = "code"
                cboGvTaxCode.DataValueField = "code"
                cboGvTaxCode.DataBind()

                Dim sTaxCode As String = DirectCast(e.Row.FindControl("lblTaxCode"), Label).Text
                ' A tax code in lblTaxCode that is not one of the listed codes is added to the list;
                ' the blank entry from the union is what lets lines without a tax code match.
                If cboGvTaxCode.Items.FindByValue(sTaxCode) Is Nothing Then
                    cboGvTaxCode.Items.Add(New ListItem(sTaxCode, sTaxCode))
                End If
                ' FindByValue cannot return Nothing here, because a missing code was just added
                ' above.
                cboGvTaxCode.Items.FindByValue(sTaxCode).Selected = True
                ' Clearing first keeps repeated binds from duplicating Yes/No. The labels must
                ' hold "Y" or "N" for SelectedValue to succeed.
                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text
                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

            ElseIf e.Row.RowType = DataControlRowType.Header Then
                ' Column visibility is applied to this page's gvList, not to the sender, so the
                ' handler only fits that grid.
                ShowAndHideDimension(e.Row, Me.gvList)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Hides each dimension column whose dimension is inactive, and replaces the header text of
    ''' active ones with their description. It must run on the header row, whose cells still show
    ''' the "Dimension n" captions.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dtdimension As New DataTable
        Dim vb As New BasePage
        Dim varFullSQL As String = ""
        Dim dim1 As String = ""
        Dim dim2 As String = ""
        Dim dim3 As String = ""
        Dim dim4 As String = ""
        Dim dim5 As String = ""
        Dim dim1Desc As String = ""
        Dim dim2Desc As String = ""
        Dim dim3Desc As String = ""
        Dim dim4Desc As String = ""
        Dim dim5Desc As String = ""


        ' The ifnull calls turn NULL into 0 or an empty string, so the string assignments below
        ' never receive DBNull.
        varFullSQL = "Select dimName, " &
                     "      ifnull(dimActive,0) as dimActive, " &
                     "      ifnull(DimDesc,'') as DimDesc " &
                     "From dimension Order by dimcode "

        dtdimension = vb.GetSQLQuery(varFullSQL, Session("dbName"))
        ' A dimension with no row in the table keeps an empty dimN, which is not "1", so its
        ' column is hidden.
        For Each dr As Object In dtdimension.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    dim1 = dr("dimActive")
                    dim1Desc = dr("DimDesc")
                Case "Dimension 2"
                    dim2 = dr("dimActive")
                    dim2Desc = dr("DimDesc")
                Case "Dimension 3"
                    dim3 = dr("dimActive")
                    dim3Desc = dr("DimDesc")
                Case "Dimension 4"
                    dim4 = dr("dimActive")
                    dim4Desc = dr("DimDesc")
                Case "Dimension 5"
                    dim5 = dr("dimActive")
                    dim5Desc = dr("DimDesc")
            End Select
        Next

        ' intCount tracks the cell position and assumes header cell i belongs to gv.Columns(i).
        ' For example, if the third cell reads "Dimension 2" and dim2 is "0", gv.Columns(2) is
        ' hidden.
        Dim intCount As Integer = 0
        For Each gridcell As DataControlFieldCell In gvRow.Cells
            Dim column As String
            column = gridcell.Text
            Select Case column
                Case "Dimension 1"
                    ' dimActive is compared as the string "1". A stored 0, or a NULL turned into
                    ' 0, hides the column instead of relabelling it.
                    If dim1 = "1" Then
                        gridcell.Text = dim1Desc
                    Else
                        gv.Columns(intCount).Visible = False
                    End If
                Case "Dimension 2"
                    If dim2 = "1" Then
                        gridcell.Text = dim2Desc
                    Else
                        gv.Columns(intCount).Visible = False
                    End If
                Case "Dimension 3"
                    If dim3 = "1" Then
                        gridcell.Text = dim3Desc
                    Else
                        gv.Columns(intCount).Visible = False
                    End If
                Case "Dimension 4"
                    If dim4 = "1" Then
                        gridcell.Text = dim4Desc
                    Else
                        gv.Columns(intCount).Visible = False
                    End If
                Case "Dimension 5"
                    If dim5 = "1" Then
                        gridcell.Text = dim5Desc
                    Else
                        gv.Columns(intCount).Visible = False
                    End If
            End Select

            intCount = intCount + 1
        Next

    End Sub

End Class
