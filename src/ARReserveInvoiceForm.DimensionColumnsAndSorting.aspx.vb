' Relabels or hides a grid's dimension columns according to the dimension table, and handles grid
' sorting. ShowAndHideDimension first reads each dimension's active flag and description from the
' database named in Session("dbName"). It then walks the cells of the given row. Each cell whose
' text is "Dimension 1" through "Dimension 5" is renamed to that dimension's description if the
' dimension is active; otherwise the grid column at the same position is hidden. SortDirection
' keeps a direction string in ViewState across postbacks. OnSorting forwards the clicked column's
' sort expression to PopulateItems.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data

Imports System.Web.Services
Imports System.Linq
Imports System.Web.Script.Services

Partial Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)

        Dim dtDimension As New DataTable
        Dim bpBasePage As New BasePage
        Dim sqlString As String = ""

        Dim sqlResult As String = ""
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
        ' ifnull turns a missing flag into 0 and a missing description into an empty string, so
        ' the string assignments below receive values rather than DBNull.
        sqlString = "Select dimName,       ifnull(dimActive,0) as dimActive,       ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
        dtDimension = bpBasePage.GetSQLQuery(sqlString, Session("dbName"))

        For Each dr As Object In dtDimension.Rows
            ' Only these five exact names are recognised and other rows are ignored; if a name
            ' appears twice, the later row in dimcode order overwrites the earlier one.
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

        ' intCount is the cell's position and is used directly as the gv.Columns index, so cell i
        ' is taken to belong to column i.
        Dim intCount As Integer = 0
        For Each c As DataControlFieldCell In gvRow.Cells()
            Select Case c.Text
                Case "Dimension 1"
                    ' Only a flag of 1 keeps the column. A flag of 0, or a dimension missing from
                    ' the table (dim stays ""), hides it; for example, an inactive Dimension 3 in
                    ' the fourth cell hides gv.Columns(3).
                    If dim1 = "1" Then
                        c.Text = dim1Name
                    Else
                        gv.Columns.Item(intCount).Visible = False
                    End If
                Case "Dimension 2"
                    If dim2 = "1" Then
                        c.Text = dim2Name
                    Else
                        gv.Columns.Item(intCount).Visible = False
                    End If
                Case "Dimension 3"
                    If dim3 = "1" Then
                        c.Text = dim3Name
                    Else
                        gv.Columns.Item(intCount).Visible = False
                    End If
                Case "Dimension 4"
                    If dim4 = "1" Then
                        c.Text = dim4Name
                    Else
                        gv.Columns.Item(intCount).Visible = False
                    End If
                Case "Dimension 5"
                    If dim5 = "1" Then
                        c.Text = dim5Name
                    Else
                        gv.Columns.Item(intCount).Visible = False
                    End If

            End Select
            ' The counter advances for every cell, matched or not, so it stays aligned with the
            ' column indexes.
            intCount += 1
        Next

    End Sub
    Private Property SortDirection() As String
        Get
            ' Returns "ASC" until a value has been stored in ViewState for this page.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' Only the sort expression is passed on; no sort direction is read or changed here.
        PopulateItems(e.SortExpression)
    End Sub

End Class
