' Exposes PPMPReport to the Crystal Reports cache as an ICachedReport component. CreateReport
' builds a new PPMPReport and copies this component's Site onto it. The caching settings return
' constants: cacheable, no shared logon info, and the shared default timeout. Their setters
' discard every value.
Imports System.ComponentModel
Imports System.Drawing
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedPPMPReport
    Inherits Component
    Implements ICachedReport

    Public Overridable Function GetCustomizedCacheKey(
        ByVal request As RequestContext) As System.String _
        Implements ICachedReport.GetCustomizedCacheKey

        ' No custom key part is supplied for the request.
        Dim key As String
        key = Nothing
        Return key

    End Function

#Region " IReportSource.ICachedReport "
    Public Overridable Function CreateReport() _
        As ReportDocument _
        Implements ICachedReport.CreateReport
        ' Each call returns a new PPMPReport carrying this component's Site.
        Dim rpt As New PPMPReport
        rpt.Site = Me.Site
        Return rpt
    End Function

    ''' <summary>
    ''' Property setters are empty, so this value and the two below cannot be changed through them.
    ''' </summary>
    Public Overridable Property IsCacheable() _
        As Boolean _
        Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ' Leave alone.
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() _
        As Boolean _
        Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
            ' Leave alone.
        End Set
    End Property

    Public Overridable Property CacheTimeOut() _
        As TimeSpan _
        Implements ICachedReport.CacheTimeOut
        Get
            ' Shared timeout constant, the same value the other report wrappers return.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal Value As TimeSpan)
            ' Leave alone.
        End Set
    End Property
#End Region

End Class
