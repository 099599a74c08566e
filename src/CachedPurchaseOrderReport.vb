' Exposes PurchaseOrderReport as a cacheable Crystal Reports source: the engine reads the fixed
' settings below and calls CreateReport whenever it needs a fresh report instance.
Imports Microsoft.VisualBasic
Imports System
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine

<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedPurchaseOrderReport
    Inherits System.ComponentModel.Component
    Implements CrystalDecisions.ReportSource.ICachedReport

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Always True; the empty setter means any value assigned is dropped and the getter's result
    ''' stays the same.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Return false
        End Get
        Set
        End Set
    End Property

    ''' <summary>
    ''' The timeout is taken from CachedReportConstants.DEFAULT_TIMEOUT, so it changes together with
    ''' that constant; values set here are lost.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
        End Set
    End Property

    Public Overridable Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As PurchaseOrderReport = New PurchaseOrderReport
        ' Copying Site gives the new report the same component site, and so the same container, as
        ' this wrapper.
        rpt.Site = Me.Site
        Return rpt
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        ' No custom key is built: the result is Nothing whatever the request holds.
        Dim key As String = Nothing
        Return key
    End Function
End Class
