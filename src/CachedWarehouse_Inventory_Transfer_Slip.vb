' Wraps the Warehouse_Inventory_Transfer_Slip report as a component that the Crystal Reports
' caching layer can use through ICachedReport. It always reports itself as cacheable with the
' default timeout and never shares database logon info. Each CreateReport call builds a new report
' document for that layer to use.
Option Strict On
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports System.ComponentModel
Imports System.Drawing
Imports CrystalDecisions.Shared

<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")> _
Public Class CachedWarehouse_Inventory_Transfer_Slip
    Inherits Component
    Implements ICachedReport

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The setters below ignore any assigned value, so this getter and the other two property
    ''' getters always return their fixed answers whatever a designer or caller sets.
    ''' </summary>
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

    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As System.TimeSpan)

        End Set
    End Property

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim report As Warehouse_Inventory_Transfer_Slip
        report = New Warehouse_Inventory_Transfer_Slip()
        ' The new report receives this component's Site, so it is placed in the same container as
        ' the wrapper that created it.
        report.Site = Site
        Return report
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        ' Returning Nothing means no request-specific cache key is supplied.
        Dim key As String = Nothing

        Return key
    End Function

End Class
