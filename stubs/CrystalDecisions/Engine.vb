' Stand-in for the Crystal Reports runtime, written from BeldeTix's callers (not the real runtime).
' It does not read .rpt layouts (none are shipped): a report is its name and the data it is given,
' and Export() writes that data to a PDF (PdfExport.vb). A subreport that a caller names is made on
' first use and holds its own data.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Inherits Component

        Private _path As String
        Friend ReadOnly SubreportName As String
        Friend Data As DataTable

        Public ReadOnly Property ExportOptions As New ExportOptions
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property Subreports As New List(Of ReportDocument)
        Public ReadOnly Property ReportDefinition As ReportDefinition

        Public Sub New()
            ReportDefinition = New ReportDefinition(Me)
        End Sub

        Friend Sub New(subreportName As String)
            Me.New()
            Me.SubreportName = subreportName
        End Sub

        ''' <summary>Keeps the layout's path, for the title; the file need not exist.</summary>
        Public Sub Load(path As String)
            _path = path
        End Sub

        Public Sub SetDataSource(table As DataTable)
            Data = table
            Database.Tables.Clear()
            Database.Tables.Add(New Table With {.Name = table.TableName, .Location = table.TableName})
        End Sub

        ''' <summary>Holds no file or engine to release; the data stays for a viewer that renders later.</summary>
        Public Sub Close()
        End Sub

        Public Sub Export()
            Dim disk = TryCast(ExportOptions.DestinationOptions, DiskFileDestinationOptions)
            If ExportOptions.ExportDestinationType <> ExportDestinationType.DiskFile OrElse
               ExportOptions.ExportFormatType <> ExportFormatType.PortableDocFormat OrElse disk Is Nothing Then
                Throw New NotSupportedException("Only a PDF to a disk file can be exported.")
            End If
            PdfExport.Write(disk.DiskFileName, Lines())
        End Sub

        Friend Function Title() As String
            Dim generated = TryCast(Me, ReportClass)
            If generated IsNot Nothing AndAlso Not String.IsNullOrEmpty(generated.ResourceName) Then
                Return IO.Path.GetFileNameWithoutExtension(generated.ResourceName)
            End If
            If Not String.IsNullOrEmpty(SubreportName) Then Return SubreportName
            If Not String.IsNullOrEmpty(_path) Then Return IO.Path.GetFileNameWithoutExtension(_path)
            Return Me.GetType().Name
        End Function

        ''' <summary>
        ''' The title, then one "column: value" line per column of each row, a blank line after each
        ''' row; then each subreport that is not suppressed, the same way.
        ''' </summary>
        Friend Function Lines() As List(Of String)
            Dim result As New List(Of String) From {Title(), ""}
            If Data IsNot Nothing Then
                For Each row As DataRow In Data.Rows
                    For Each col As DataColumn In Data.Columns
                        result.Add(col.ColumnName & ": " & Convert.ToString(row(col)))
                    Next
                    result.Add("")
                Next
            End If
            For Each sro In VisibleSubreports()
                result.AddRange(sro.OpenSubreport(sro.SubreportName).Lines())
            Next
            Return result
        End Function

        Friend Iterator Function VisibleSubreports() As IEnumerable(Of SubreportObject)
            For Each ro In ReportDefinition.ReportObjects
                Dim sro = TryCast(ro, SubreportObject)
                If sro IsNot Nothing AndAlso Not sro.ObjectFormat.EnableSuppress Then Yield sro
            Next
        End Function
    End Class

    ''' <summary>Base of the report classes generated from .rpt layouts.</summary>
    Public Class ReportClass
        Inherits ReportDocument

        Public Overridable Property ResourceName As String
        Public Overridable Property NewGenerator As Boolean
        Public Overridable Property FullResourceName As String
    End Class

    Public Class ReportDefinition
        Private ReadOnly _owner As ReportDocument

        Public ReadOnly Property Sections As New Sections
        Public ReadOnly Property ReportObjects As ReportObjects

        Friend Sub New(owner As ReportDocument)
            _owner = owner
            ReportObjects = New ReportObjects(Me)
        End Sub

        ''' <summary>Makes the subreport a caller names, in the last section, with a report of its own.</summary>
        Friend Function AddSubreport(name As String) As SubreportObject
            Dim report As New ReportDocument(name)
            _owner.Subreports.Add(report)
            Dim sro As New SubreportObject(name, _owner)
            If Sections.Count = 0 Then Sections.Add(New Section)
            Sections(Sections.Count - 1).ReportObjects.Add(sro)
            ReportObjects.Add(sro)
            Return sro
        End Function
    End Class

    Public Class Sections
        Inherits Collection(Of Section)
    End Class

    Public Class Section
        Public ReadOnly Property ReportObjects As New ReportObjects(Nothing)
    End Class

    Public Class ReportObjects
        Inherits Collection(Of ReportObject)

        Private ReadOnly _definition As ReportDefinition

        Friend Sub New(definition As ReportDefinition)
            _definition = definition
        End Sub

        ''' <summary>The object of that name; in a report's definition, a new subreport if there is none.</summary>
        Default Public Overloads ReadOnly Property Item(name As String) As ReportObject
            Get
                For Each ro In Me
                    If String.Equals(ro.Name, name, StringComparison.OrdinalIgnoreCase) Then Return ro
                Next
                If _definition Is Nothing Then Return Nothing
                Return _definition.AddSubreport(name)
            End Get
        End Property
    End Class

    Public Class ReportObject
        Public ReadOnly Property Name As String
        Public ReadOnly Property Kind As ReportObjectKind

        Friend Sub New(name As String, kind As ReportObjectKind)
            Me.Name = name
            Me.Kind = kind
        End Sub
    End Class

    Public Class SubreportObject
        Inherits ReportObject

        Private ReadOnly _owner As ReportDocument

        Public ReadOnly Property SubreportName As String
        Public ReadOnly Property ObjectFormat As New ObjectFormat

        Friend Sub New(name As String, owner As ReportDocument)
            MyBase.New(name, ReportObjectKind.SubreportObject)
            SubreportName = name
            _owner = owner
        End Sub

        Public Function OpenSubreport(name As String) As ReportDocument
            Return _owner.Subreports.Find(Function(r) String.Equals(r.SubreportName, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class ObjectFormat
        Public Property EnableSuppress As Boolean
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Collection(Of Table)
    End Class

    Public Class Table
        Public Property Name As String
        Public Property Location As String
    End Class

    Public Class DataDefinition
        Public ReadOnly Property ParameterFields As New Collection(Of IParameterField)
    End Class

End Namespace
