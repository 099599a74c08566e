' Exposes the CheckVoucherv2 report to a Crystal Reports caching host through ICachedReport. The
' host reads the three properties, whose getters return fixed values and whose setters discard any
' assignment. It calls CreateReport for a report instance and GetCustomizedCacheKey to see whether
' a custom cache key applies.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System.Drawing


<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCheckVoucherv2
    Inherits Component
    Implements ICachedReport

    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get

        Set(ByVal value As TimeSpan)

        End Set
    End Property

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim rptDoc As ReportDocument = New CheckVoucherv2()
        ' Gives the new report the same container site as this component; the site is Nothing when
        ' the component was never sited.
        rptDoc.Site = Me.Site
        Return rptDoc
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        ' Returning Nothing supplies no custom key, which leaves the choice of key to the host.
        Dim key As String = Nothing
        Return key
    End Function
End Class
