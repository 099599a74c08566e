' Adapts the invoice grid's dimension columns to the settings in the dimension table and keeps a
' sort direction in view state across postbacks. ShowAndHideDimension reads each dimension's
' active flag and description, then walks the cells of a given row. Cells reading "Dimension 1" to
' "Dimension 5" are relabelled when active, and their grid columns are hidden when not. Sorting
' events pass the chosen sort expression to PopulateItems.
Imports System.Data.SqlClient
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Data

Partial Class ARInvoiceForm
    Inherits System.Web.UI.Page

    Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As New DataTable
        Dim ds As New BasePage
        Dim strSQl As String = ""
        Dim d1 As String = ""
        Dim d2 As String = ""
        Dim d3 As String = ""
        Dim d4 As String = ""
        Dim d5 As String = ""
        Dim h1 As String = ""
        Dim h2 As String = ""
        Dim h3 As String = ""
        Dim h4 As String = ""
        Dim h5 As String = ""
        ' ifnull turns a missing flag into 0 and a missing description into an empty string, so
        ' every returned dimension gets a value.
        strSQl = "Select dimName, " & _
                 "      ifnull(dimActive,0) as dimActive, " & _
                 "      ifnull(DimDesc,'') as DimDesc " & _
                 "From dimension Order by dimcode "
        dt = ds.GetSQLQuery(strSQl, CStr(Session("dbName")))

        ' Rows with other names are ignored, and a later row with the same name overwrites an
        ' earlier one. A dimension with no row keeps an empty flag, so its column is hidden below.
        For Each r As Object In dt.Rows
            Select Case r.Item("dimName")
                Case "Dimension 1" : d1 = r.Item("dimActive") : h1 = r.Item("DimDesc")
                Case "Dimension 2" : d2 = r.Item("dimActive") : h2 = r.Item("DimDesc")
                Case "Dimension 3" : d3 = r.Item("dimActive") : h3 = r.Item("DimDesc")
                Case "Dimension 4" : d4 = r.Item("dimActive") : h4 = r.Item("DimDesc")
                Case "Dimension 5" : d5 = r.Item("dimActive") : h5 = r.Item("DimDesc")
            End Select
        Next

        Dim i As Integer = 0
        ' i counts every cell, so it matches the column index only if the row has one cell per
        ' grid column.
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                ' For example, "Dimension 2" in the fourth cell with flag 0 hides gv.Columns(3).
                ' With flag 1, the cell shows that dimension's description instead.
                Case "Dimension 1" : If d1 = "1" Then cell.Text = h1 Else gv.Columns(i).Visible = False
                Case "Dimension 2" : If d2 = "1" Then cell.Text = h2 Else gv.Columns(i).Visible = False
                Case "Dimension 3" : If d3 = "1" Then cell.Text = h3 Else gv.Columns(i).Visible = False
                Case "Dimension 4" : If d4 = "1" Then cell.Text = h4 Else gv.Columns(i).Visible = False
                Case "Dimension 5" : If d5 = "1" Then cell.Text = h5 Else gv.Columns(i).Visible = False
                Case Else
            End Select
            i += 1
        Next
    End Sub

    Private Property SortDirection() As String
        Get
            ' Falls back to "ASC" until a direction has been stored.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        'Call the Sort Function
        PopulateItems(e.SortExpression)
    End Sub

End Class
