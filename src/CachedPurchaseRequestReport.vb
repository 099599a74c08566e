' Provides PurchaseRequestReport documents to the Crystal Reports cache through ICachedReport.
' CreateReport returns a new report each time it is called. The other members hand the cache fixed
' settings: cacheable, no shared database logon, and the timeout from CachedReportConstants. Their
' setters discard whatever is assigned.
Option Strict On
Option Explicit On
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

''' <summary>
''' report.bmp is found next to the ExportOptions type and shown as the toolbox icon.
''' </summary>
<ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedPurchaseRequestReport
  Inherits System.ComponentModel.Component
  Implements ICachedReport
  
  Public Overridable Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
    Dim rpt As CrystalDecisions.CrystalReports.Engine.ReportDocument

    'parser-inserted code
    rpt = New PurchaseRequestReport
    ' Passing on this component's Site ties the new report to the same container.
    rpt.Site = Me.Site
    'end of parser-inserted code

    Return rpt
  End Function
  ''' <summary>
  ''' Nothing is returned for every request, since the request argument is not used.
  ''' </summary>
  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    'Default implementation, use report name as cache key
    key = Nothing

    Return key
  End Function
  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      Return True
    End Get

    Set
    End Set
  End Property
  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get

    Set
    End Set
  End Property
  ''' <summary>
  ''' The getter always reads the shared constant, so every report built by this factory uses one
  ''' timeout.
  ''' </summary>
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get

    Set
    End Set
  End Property

End Class
