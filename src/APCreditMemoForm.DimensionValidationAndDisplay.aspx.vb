' Drives the five optional dimension columns of the credit memo line grid from the dimension
' table. One routine relabels or hides the columns, and the other rejects a line whose required
' dimension text box is blank. Both run the same query through BasePage.GetSQLQuery against the
' database named in Session("dbName"). Both map rows named "Dimension 1" through "Dimension 5" to
' an active flag and a description. A dimension counts as active only when its flag reads "1", so
' a dimension with no row keeps an empty flag and is treated as inactive.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns True when each active dimension shown as a grid column has a non-blank entry in
    ''' gvRow. Otherwise it returns False at the first blank one in column order and puts a prompt
    ''' naming that dimension's description in mMessage. On success mMessage is left unchanged.
    ''' </summary>
    Public Function ValidateDimension(ByRef gvRow As GridViewRow,
                                      ByRef gv As GridView,
                                      ByRef mMessage As String) As Boolean

        Dim dt As New DataTable
        Dim vBal As New BasePage
        Dim vSql As String = ""
        Dim Dim1 As String = ""
        Dim Dim2 As String = ""
        Dim Dim3 As String = ""
        Dim Dim4 As String = ""
        Dim Dim5 As String = ""

        Dim Dim1Desc As String = ""
        Dim Dim2Desc As String = ""
        Dim Dim3Desc As String = ""
        Dim Dim4Desc As String = ""
        Dim Dim5Desc As String = ""

        ' The five text boxes are looked up in the first cell of the row being checked. Each
        ' active dimension column needs its box there, because its Text is read directly.
        Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' ifnull turns a null flag into 0 and a null description into an empty string. A dimension
        ' with no flag set is therefore inactive, and a prompt for it would show a blank name.
        vSql = "Select dimName, " &
                "      ifnull(dimActive,0) as dimActive, " &
                "      ifnull(DimDesc,'') as DimDesc" &
                " From dimension Order by dimcode "


        dt = vBal.GetSQLQuery(vSql, Session("dbName"))

        ' If two rows share a name, the later one in dimcode order wins. For example, a "Dimension
        ' 3" row with a null dimActive yields Dim3 = "0", which never equals "1", so that
        ' dimension is not required.
        For Each drow In dt.Rows
            Select Case drow("dimName")
                Case "Dimension 1"
                    Dim1 = drow("dimActive")
                    Dim1Desc = drow("DimDesc")
                Case "Dimension 2"
                    Dim2 = drow("dimActive")
                    Dim2Desc = drow("DimDesc")
                Case "Dimension 3"
                    Dim3 = drow("dimActive")
                    Dim3Desc = drow("DimDesc")
                Case "Dimension 4"
                    Dim4 = drow("dimActive")
                    Dim4Desc = drow("DimDesc")
                Case "Dimension 5"
                    Dim5 = drow("dimActive")
                    Dim5Desc = drow("DimDesc")
            End Select

        Next

        ' The grid's rows only gate the check: the body runs once, for the first row, while the
        ' text boxes read always come from gvRow. With an empty grid nothing is checked and the
        ' result is True.
        For Each row As GridViewRow In gv.Rows
            For colCount = 0 To gv.Columns.Count - 1

                ' Matches on the column's HeaderText. ShowAndHideDimension leaves HeaderText
                ' unchanged because it rewrites only the header cell text.
                Select Case gv.Columns(colCount).HeaderText

                    Case "Dimension 1"
                        If Dim1 = "1" Then
                            If Trim(txtOcrCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Dim1Desc & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If Dim2 = "1" Then
                            If Trim(txtOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Dim2Desc & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If Dim3 = "1" Then
                            If Trim(txtOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Dim3Desc & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If Dim4 = "1" Then
                            If Trim(txtOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Dim4Desc & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If Dim5 = "1" Then
                            If Trim(txtOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & Dim5Desc & "."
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
    ''' Given a header row, this replaces each "Dimension N" cell's text with the dimension's
    ''' description when the dimension is active. Otherwise it hides the grid column at the same
    ''' position. Cells are paired with columns by position, so the row's cells must line up
    ''' one-to-one with gv.Columns.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow,
                                    ByRef gv As GridView)
        Dim dt As New DataTable
        Dim vBal As New BasePage
        Dim vSql As String = ""
        Dim Dim1 As String = ""
        Dim Dim2 As String = ""
        Dim Dim3 As String = ""
        Dim Dim4 As String = ""
        Dim Dim5 As String = ""

        Dim Dim1Desc As String = ""
        Dim Dim2Desc As String = ""
        Dim Dim3Desc As String = ""
        Dim Dim4Desc As String = ""
        Dim Dim5Desc As String = ""


        vSql = "Select dimName, " &
                "      ifnull(dimActive,0) as dimActive, " &
                "      ifnull(DimDesc,'') as DimDesc" &
                " From dimension Order by dimcode "


        dt = vBal.GetSQLQuery(vSql, Session("dbName"))

        For Each drow In dt.Rows
            Select Case drow("dimName")
                Case "Dimension 1"
                    Dim1 = drow("dimActive")
                    Dim1Desc = drow("DimDesc")
                Case "Dimension 2"
                    Dim2 = drow("dimActive")
                    Dim2Desc = drow("DimDesc")
                Case "Dimension 3"
                    Dim3 = drow("dimActive")
                    Dim3Desc = drow("DimDesc")
                Case "Dimension 4"
                    Dim4 = drow("dimActive")
                    Dim4Desc = drow("DimDesc")
                Case "Dimension 5"
                    Dim5 = drow("dimActive")
                    Dim5Desc = drow("DimDesc")
            End Select

        Next

        Dim index As Integer = 0
        ' Once a cell is relabeled its text no longer reads "Dimension N", so a repeat call on the
        ' same row skips it.
        For Each header As DataControlFieldCell In gvRow.Cells
            Select Case header.Text
                Case "Dimension 1"
                    If Dim1 = "1" Then
                        header.Text = Dim1Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 2"
                    If Dim2 = "1" Then
                        header.Text = Dim2Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 3"
                    If Dim3 = "1" Then
                        header.Text = Dim3Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 4"
                    If Dim4 = "1" Then
                        header.Text = Dim4Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 5"
                    If Dim5 = "1" Then
                        header.Text = Dim5Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
            End Select

            ' index advances for every cell, matched or not, so it stays equal to the cell's
            ' column position.
            index = index + 1
        Next
    End Sub


End Class
