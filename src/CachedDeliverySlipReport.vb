Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Web
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

''' <summary>
''' Component that lets the Crystal Reports cache build DeliverySlipReport instances. It is always
''' cacheable, uses the default timeout and does not share database logon info.
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> Public Class CachedDeliverySlipReport
    Inherits Component
    Implements ICachedReport

    ''' <summary>
    ''' Each call builds a new report that carries this component's Site.
    ''' </summary>
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim rpt As DeliverySlipReport = New DeliverySlipReport
        rpt.Site = Me.Site
        Return rpt
    End Function

    ''' <summary>
    ''' Always returns Nothing; no key is built from the request.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing
        Return key
    End Function

    <Browsable(False)> Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set
            'There is no Set implementation required for this property
            'as it always returns the same value in the Get.
        End Set
    End Property

    ''' <summary>
    ''' Always False; values passed to the setter are ignored.
    ''' </summary>
    <Browsable(False)> Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set
            'There is no Set implementation required for this property
            'as it always returns the same value in the Get.
        End Set
    End Property

    ''' <summary>
    ''' The setter is ignored, so the timeout cannot be changed per instance.
    ''' </summary>
    <Browsable(False)> Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set
            'There is no Set implementation required for this property
            'as it always returns the same value in the Get.
        End Set
    End Property
End Class
