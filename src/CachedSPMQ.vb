Imports System.ComponentModel
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing
Imports CrystalDecisions.Shared

''' <summary>
''' Crystal Reports cache wrapper around SPMQ.
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> Public Class CachedSPMQ
    Inherits Component
    Implements ICachedReport
    'Caching settings
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            ' Always cacheable. This setter ignores assigned values, as do the other setters here.
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            ' Always False; assigning a value has no effect.
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As TimeSpan)
        End Set
    End Property

    'this method will only get invoked only if the report is not found
    'in the cache on the cahce server.
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        ' Site is passed on so the report sits in the same component container as this wrapper.
        Dim rptDoc As New SPMQ

        rptDoc.Site = Site
        Return rptDoc
    End Function

    ' the string returned by this method is used as the key for caching the report
    'by default the SAP BO Enterprise server name is used as a key.
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        ' Returning Nothing leaves the default key described above in force.
        Dim key As String = Nothing

        Return key
    End Function
End Class
