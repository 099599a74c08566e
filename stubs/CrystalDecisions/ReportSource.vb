' Stand-in for the Crystal Reports runtime, written from BeldeTix's callers (not the real runtime):
' the interface the Cached* components implement, and its default cache time.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.ReportSource

    Public Interface ICachedReport
        Property IsCacheable As Boolean
        Property ShareDBLogonInfo As Boolean
        Property CacheTimeOut As TimeSpan
        Function CreateReport() As ReportDocument
        Function GetCustomizedCacheKey(request As RequestContext) As String
    End Interface

    Public Class CachedReportConstants
        Public Shared ReadOnly DEFAULT_TIMEOUT As TimeSpan = TimeSpan.FromMinutes(5)
    End Class

End Namespace
