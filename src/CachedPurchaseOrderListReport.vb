' Exposes PurchaseOrderListReport as a cacheable Crystal Reports source: the engine reads the
' fixed settings below and calls CreateReport whenever it needs a fresh report instance.
Imports Microsoft.VisualBasic
Imports System
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine

<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedPurchaseOrderListReport
    Inherits System.ComponentModel.Component
    Implements CrystalDecisions.ReportSource.ICachedReport

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' The getter always returns True and the setter discards its value, so caching cannot be
    ''' switched off through this property.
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
    ''' Read from the shared CachedReportConstants value, so editing that constant changes this
    ''' timeout; assignments here are ignored.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
        End Set
    End Property

    Public Overridable Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As PurchaseOrderListReport = New PurchaseOrderListReport
        ' Handing over this component's Site places the new report in the same container as the
        ' wrapper.
        rpt.Site = Me.Site
        Return rpt
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        ' Returns Nothing for every request; the request argument is never read.
        Dim key As String = Nothing
        Return key
    End Function
End Class
