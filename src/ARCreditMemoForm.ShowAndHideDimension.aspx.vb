' Relabels or hides five dimension columns of a grid according to the dimension table.
' ShowAndHideDimension reads every dimension row from the session's database, then walks the given
' row's cells. A cell whose text is one of the names Dimension 1 to Dimension 5 takes that
' dimension's description when its flag is 1. Otherwise the grid column at the cell's position is
' hidden.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Changes gvRow's cell texts and gv's column visibility in place. A relabelled cell no longer
    ''' matches any case on a later call.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dtdim As New DataTable
        Dim pub As New BasePage
        Dim strsql As String = ""

        Dim dim1 As String = ""
        Dim dim2 As String = ""
        Dim dim3 As String = ""
        Dim dim4 As String = ""
        Dim dim5 As String = ""

        Dim dim1name As String = ""
        Dim dim2name As String = ""
        Dim dim3name As String = ""
        Dim dim4name As String = ""
        Dim dim5name As String = ""

        ' ifnull turns a missing flag into 0 and a missing description into '', so the assignments
        ' below never receive DBNull.
        strsql = "Select dimName," & _
                    "       ifnull(dimActive,0) as dimActive," & _
                    "       ifnull(DimDesc,'') as DimDesc " & _
                    "From dimension " &
                    "Order by dimcode "

        dtdim = pub.GetSQLQuery(strsql, Session("dbName"))

        ' Other names are ignored, and a later duplicate row overwrites an earlier one. A
        ' dimension with no row keeps "" as its flag, so its column is hidden.
        For Each r In dtdim.Rows
            Select Case r("dimName")
                Case "Dimension 1"
                    dim1 = r("dimActive")
                    dim1name = r("DimDesc")
                Case "Dimension 2"
                    dim2 = r("dimActive")
                    dim2name = r("DimDesc")
                Case "Dimension 3"
                    dim3 = r("dimActive")
                    dim3name = r("DimDesc")
                Case "Dimension 4"
                    dim4 = r("dimActive")
                    dim4name = r("DimDesc")
                Case "Dimension 5"
                    dim5 = r("dimActive")
                    dim5name = r("DimDesc")
            End Select
        Next

        Dim i As Integer = 0
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                Case "Dimension 1"
                    ' Example: dimActive 1 with DimDesc Region relabels the cell Region, while
                    ' dimActive 0 hides column i.
                    If dim1 = "1" Then
                        cell.Text = dim1name
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 2"
                    If dim2 = "1" Then
                        cell.Text = dim2name
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 3"
                    If dim3 = "1" Then
                        cell.Text = dim3name
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 4"
                    If dim4 = "1" Then
                        cell.Text = dim4name
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 5"
                    If dim5 = "1" Then
                        cell.Text = dim5name
                    Else
                        gv.Columns(i).Visible = False
                    End If
            End Select
            ' i counts every cell, matched or not, so it keeps indexing the grid column at the
            ' cell's own position.
            i = i + 1
        Next

    End Sub
End Class
