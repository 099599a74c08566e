' Adapts EmpClosedChecksReport to ICachedReport for use as a toolbox component. The factory method
' hands out a new report each time, carrying this component's Site. The other members return
' constants: no custom key, cacheable, no shared database logon and the default timeout.
Option Strict Off

Imports System
Imports System.Drawing
Imports System.Drawing.Design
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel

''' <summary>
''' The toolbox icon is the "report.bmp" resource resolved against the ExportOptions type.
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedEmpClosedChecksReport
    Inherits Component
    Implements ICachedReport

#Region " ICachedReport Members"

    ''' <summary>
    ''' Nothing is returned for every request, so callers get no report-specific key.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing

        Return key
    End Function

    ''' <summary>
    ''' Builds a separate EmpClosedChecksReport on each call and shares this component's Site with
    ''' it.
    ''' </summary>
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim Report As New EmpClosedChecksReport
        Report.Site = Site
        Return Report
    End Function

    ''' <summary>
    ''' Constant True, and the setter ignores its value.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Constant False, and assigned values are ignored.
    ''' </summary>
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get

        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Always the default timeout constant, whatever value is assigned.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal Value As TimeSpan)
        End Set
    End Property

#End Region

End Class
