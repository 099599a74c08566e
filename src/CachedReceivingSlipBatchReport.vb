' Exposes ReceivingSlipBatchReport as a cacheable Crystal Reports source: the engine reads the
' fixed settings below and calls CreateReport whenever it needs a fresh report instance.
Imports Microsoft.VisualBasic
Imports System
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine

<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedReceivingSlipBatchReport
    Inherits System.ComponentModel.Component
    Implements CrystalDecisions.ReportSource.ICachedReport

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' The getter is fixed at True and the setter does nothing, so assigning False still leaves
    ''' caching enabled.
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
    ''' Shares CachedReportConstants.DEFAULT_TIMEOUT with the other wrappers here, so one edit there
    ''' changes all of them; the setter discards values.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
        End Set
    End Property

    Public Overridable Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As ReceivingSlipBatchReport = New ReceivingSlipBatchReport
        ' Each call builds a new ReceivingSlipBatchReport and passes this component's Site on to
        ' it.
        rpt.Site = Me.Site
        Return rpt
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        ' Always Nothing; the request context is ignored when forming the key.
        Dim key As String = Nothing
        Return key
    End Function
End Class
