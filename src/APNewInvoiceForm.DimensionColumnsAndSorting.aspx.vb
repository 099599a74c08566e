' Builds the grid's dimension columns from the database and handles sorting. ShowAndHideDimension
' reads every row of the dimension table and keeps the active flag and description of the five
' fixed dimensions. It then walks a header row, relabelling active dimension columns with their
' descriptions and hiding inactive ones. SortDirection keeps a direction in ViewState across
' postbacks, and OnSorting passes the clicked column's sort expression to PopulateItems.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Net.Mail
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Services
Imports System.Web.Mail
Imports MySql.Data.MySqlClient
Imports System.Math
Imports Newtonsoft.Json
Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page


    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As DataTable = New DataTable
        Dim objclass As BasePage = New BasePage
        Dim qstring As String = ""
        Dim dimactive1 As String = ""
        Dim dimactive2 As String = ""
        Dim dimactive3 As String = ""
        Dim dimactive4 As String = ""
        Dim dimactive5 As String = ""
        Dim dimname1 As String = ""
        Dim dimname2 As String = ""
        Dim dimname3 As String = ""
        Dim dimname4 As String = ""
        Dim dimname5 As String = ""

        qstring = "Select dimName, " + _
                     "      ifnull(dimActive,0) as dimActive, " + _
                     "      ifnull(DimDesc,'') as DimDesc " + _
                     "From dimension Order by dimcode "

        ' The query runs against the database named in Session("dbName"), and ifnull turns a
        ' missing active flag into 0, which later counts as inactive.
        dt = objclass.GetSQLQuery(qstring, Session("dbName"))

        For Each rw As Object In dt.Rows

            ' Only the exact names "Dimension 1" to "Dimension 5" are kept, and any other row is
            ' ignored. If a name appears twice, the later row by dimcode overwrites the earlier
            ' one.
            Select Case rw("dimName")
                Case "Dimension 1"
                    dimactive1 = rw("dimActive")
                    dimname1 = rw("DimDesc")
                Case "Dimension 2"
                    dimactive2 = rw("dimActive")
                    dimname2 = rw("DimDesc")
                Case "Dimension 3"
                    dimactive3 = rw("dimActive")
                    dimname3 = rw("DimDesc")
                Case "Dimension 4"
                    dimactive4 = rw("dimActive")
                    dimname4 = rw("DimDesc")
                Case "Dimension 5"
                    dimactive5 = rw("dimActive")
                    dimname5 = rw("DimDesc")
            End Select

        Next

        Dim idxCtr As Integer
        idxCtr = 0
        ' idxCtr counts every cell, matched or not, so cell position must line up with gv.Columns.
        ' For example, the fourth cell hides gv.Columns(3). A dimension with no table row keeps an
        ' active flag of "", so its column is hidden.
        For Each rw As DataControlFieldCell In gvRow.Cells
            ' Matching needs the header text to still read "Dimension N", so a cell that has
            ' already been relabelled is skipped on a later call.
            Select Case rw.Text
                Case "Dimension 1"
                    If dimactive1 = "1" Then
                        rw.Text = dimname1
                    Else
                        gv.Columns(idxCtr).Visible = False
                    End If
                Case "Dimension 2"
                    If dimactive2 = "1" Then
                        rw.Text = dimname2
                    Else
                        gv.Columns(idxCtr).Visible = False
                    End If
                Case "Dimension 3"
                    If dimactive3 = "1" Then
                        rw.Text = dimname3
                    Else
                        gv.Columns(idxCtr).Visible = False
                    End If
                Case "Dimension 4"
                    If dimactive4 = "1" Then
                        rw.Text = dimname4
                    Else
                        gv.Columns(idxCtr).Visible = False
                    End If
                Case "Dimension 5"
                    If dimactive5 = "1" Then
                        rw.Text = dimname5
                    Else
                        gv.Columns(idxCtr).Visible = False
                    End If
            End Select
            idxCtr = idxCtr + 1
        Next
        
    End Sub
    Private Property SortDirection() As String
        Get
            ' When nothing has been stored yet, the direction defaults to "ASC".
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    
    ''' <summary>
    ''' OnSorting passes only the sort expression and does not read or change SortDirection.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        PopulateItems(e.SortExpression)
    End Sub

End Class
