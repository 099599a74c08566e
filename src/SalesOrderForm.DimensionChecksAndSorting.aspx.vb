' Both dimension methods read the dimension table of the session's database and map the rows named
' Dimension 1 to Dimension 5 to an active flag and a display description. ValidateDimension uses
' those flags to require an entry in each active dimension's text box, and stops with a message at
' the first blank one. ShowAndHideDimension relabels the header cells of active dimensions and
' hides the columns of inactive ones. Each method runs its own query, so they share no state and
' can be called in any order. A ViewState-backed sort direction and a sorting handler that
' forwards to PopulateItems complete the partial class.
Imports QCore.Web.UI
Imports MySql.Data
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports BeldeTix.VBDBHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class SalesOrderForm
    Inherits System.Web.UI.Page

#Region "Validation Check for Dimension Based on Behavior"
    ''' <summary>
    ''' Returns True when no active dimension column has a blank entry; mMessage is written only
    ''' when False is returned, and it names the dimension's description.
    ''' </summary>
    Public Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        ' Each flag stays empty unless its dimension row exists, and any value other than "1"
        ' makes that dimension count as inactive, so it is skipped.
        Dim Is_dim1 As String = ""
        Dim Is_dim2 As String = ""
        Dim Is_dim3 As String = ""
        Dim Is_dim4 As String = ""
        Dim Is_dim5 As String = ""
        Dim Is_dimDesc1 As String = ""
        Dim Is_dimDesc2 As String = ""
        Dim Is_dimDesc3 As String = ""
        Dim Is_dimDesc4 As String = ""
        Dim Is_dimDesc5 As String = ""


        ' The five text boxes are looked up through the first cell of the passed row gvRow, and
        ' the checks below read these boxes rather than the rows walked by the outer loop.
        Dim ocrCode As TextBox = DirectCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim ocrCode2 As TextBox = DirectCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim ocrCode3 As TextBox = DirectCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim ocrCode4 As TextBox = DirectCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim ocrCode5 As TextBox = DirectCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' ifnull turns a missing dimActive into 0 and a missing DimDesc into an empty string, so
        ' the string assignments below never receive DBNull.
        mySQL = "Select dimName, " & _
                "      ifnull(dimActive,0) as dimActive, " & _
                "      ifnull(DimDesc,'') as DimDesc" & _
                " From dimension" & _
                " Order by dimcode "


        dt = bp.GetSQLQuery(mySQL, Session("dbName"))


        ' Rows whose dimName is not one of the five labels are ignored. If two rows share a label,
        ' the later one in dimcode order wins. The numeric dimActive is converted to text, so an
        ' active flag reads "1".
        For Each row As Object In dt.Rows
            Select Case row("dimName")
                Case "Dimension 1"
                    Is_dim1 = row("dimActive")
                    Is_dimDesc1 = row("DimDesc")
                Case "Dimension 2"
                    Is_dim2 = row("dimActive")
                    Is_dimDesc2 = row("DimDesc")
                Case "Dimension 3"
                    Is_dim3 = row("dimActive")
                    Is_dimDesc3 = row("DimDesc")
                Case "Dimension 4"
                    Is_dim4 = row("dimActive")
                    Is_dimDesc4 = row("DimDesc")
                Case "Dimension 5"
                    Is_dim5 = row("dimActive")
                    Is_dimDesc5 = row("DimDesc")
            End Select
        Next

        ' Because of Exit For the body runs at most once. An empty grid skips every check and
        ' returns True, and otherwise each column is checked once, in column order.
        For Each gridRow As GridViewRow In gv.Rows
            For i As Integer = 0 To gv.Columns.Count - 1
                ' Columns are matched by HeaderText. For example, if Dimension 2 has dimActive 1
                ' and txtOcrCode2 holds only spaces, Trim leaves it empty and the message names
                ' Dimension 2's DimDesc.
                Select Case gv.Columns(i).HeaderText
                    Case "Dimension 1"
                        If Is_dim1 = "1" Then
                            If Trim(ocrCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Is_dimDesc1 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If Is_dim2 = "1" Then
                            If Trim(ocrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Is_dimDesc2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If Is_dim3 = "1" Then
                            If Trim(ocrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Is_dimDesc3 & "."
                                Return False
                            End If
                        End If

                    Case "Dimension 4"
                        If Is_dim4 = "1" Then
                            If Trim(ocrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Is_dimDesc4 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If Is_dim5 = "1" Then
                            If Trim(ocrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Is_dimDesc5 & "."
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
    ''' gvRow is expected to be a row whose cell texts are the column header labels, such as the
    ''' grid's header row.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        Dim Is_dim1 As String = ""
        Dim Is_dim2 As String = ""
        Dim Is_dim3 As String = ""
        Dim Is_dim4 As String = ""
        Dim Is_dim5 As String = ""
        Dim Is_dimDesc1 As String = ""
        Dim Is_dimDesc2 As String = ""
        Dim Is_dimDesc3 As String = ""
        Dim Is_dimDesc4 As String = ""
        Dim Is_dimDesc5 As String = ""

        mySQL = "Select dimName, " & _
                "      ifnull(dimActive,0) as dimActive, " & _
                "      ifnull(DimDesc,'') as DimDesc" & _
                " From dimension" & _
                " Order by dimcode "


        dt = bp.GetSQLQuery(mySQL, Session("dbName"))


        For Each row As Object In dt.Rows
            Select Case row("dimName")
                Case "Dimension 1"
                    Is_dim1 = row("dimActive")
                    Is_dimDesc1 = row("DimDesc")
                Case "Dimension 2"
                    Is_dim2 = row("dimActive")
                    Is_dimDesc2 = row("DimDesc")
                Case "Dimension 3"
                    Is_dim3 = row("dimActive")
                    Is_dimDesc3 = row("DimDesc")
                Case "Dimension 4"
                    Is_dim4 = row("dimActive")
                    Is_dimDesc4 = row("DimDesc")
                Case "Dimension 5"
                    Is_dim5 = row("dimActive")
                    Is_dimDesc5 = row("DimDesc")
            End Select
        Next

        ' i follows the cell's position and serves as the column index. This assumes the row has
        ' one cell per column of gv, in the same order. For example, if the fourth cell reads
        ' Dimension 3 and its dimActive is 0, gv.Columns(3) is hidden.
        Dim i As Integer = 0

        For Each gridCell As DataControlFieldCell In gvRow.Cells
            Dim header As String = gridCell.Text

            Select Case header
                Case "Dimension 1"
                    If Is_dim1 = "1" Then
                        ' Once relabeled, the cell no longer matches its "Dimension N" case, so a
                        ' later call on the same row leaves it as it is.
                        gridCell.Text = Is_dimDesc1
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 2"
                    If Is_dim2 = "1" Then
                        gridCell.Text = Is_dimDesc2
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 3"
                    If Is_dim3 = "1" Then
                        gridCell.Text = Is_dimDesc3
                    Else
                        gv.Columns(i).Visible = False
                    End If

                Case "Dimension 4"
                    If Is_dim4 = "1" Then
                        gridCell.Text = Is_dimDesc4
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 5"
                    If Is_dim5 = "1" Then
                        gridCell.Text = Is_dimDesc5
                    Else
                        gv.Columns(i).Visible = False
                    End If
            End Select
            i = i + 1
        Next


    End Sub
#End Region

    ''' <summary>
    ''' The direction is kept in ViewState so it survives postbacks, and it reads "ASC" until a
    ''' value has been stored. IIf evaluates both branches, and Convert.ToString of Nothing gives an
    ''' empty string, so the unused branch raises no error.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState(("SortDirection")) IsNot Nothing, Convert.ToString(ViewState(("SortDirection"))), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState(("SortDirection")) = value
        End Set
    End Property

    ''' <summary>
    ''' The event's SortExpression is passed straight to PopulateItems, and this handler neither
    ''' reads nor changes SortDirection.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        PopulateItems(e.SortExpression)
    End Sub

End Class
