' Stand-in for the Crystal Reports runtime, written from BeldeTix's callers (not the real runtime):
' the export settings a report is given before Export(), and the small types the callers name.
Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        NoFormat
        PortableDocFormat
    End Enum

    Public Enum ExportDestinationType
        NoDestination
        DiskFile
    End Enum

    Public Enum ReportObjectKind
        SubreportObject
    End Enum

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        Public Property DestinationOptions As Object
        Public Property FormatOptions As Object
    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    ''' <summary>The callers only hand it on as FormatOptions; the PDF needs no settings.</summary>
    Public Class PdfRtfWordFormatOptions
    End Class

    ''' <summary>The request a cached report's key is made for; the callers read nothing from it.</summary>
    Public Class RequestContext
    End Class

    ''' <summary>A parameter of a report's layout; the stand-in's reports have none.</summary>
    Public Interface IParameterField
    End Interface

End Namespace
