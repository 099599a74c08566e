' Wraps seven report classes as toolbox components that a Crystal Reports cached report source can
' use through ICachedReport. Every wrapper has the same shape. Three read-only answers fix caching
' on, logon sharing off, and the timeout at one shared constant. CreateReport builds a fresh
' report that carries the wrapper's Site, and GetCustomizedCacheKey supplies no key. All property
' setters discard their value, so changes to caching behaviour must be made in the getters, or by
' overriding, since every member is Overridable.
Imports Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.ComponentModel
Imports System.Drawing

'To add a cached report to a Web Form: 
' In the Toolbox, Under Component tab, you will find  your cachedreport under Crystal Reports tab.
' Drag the cachedreport into your Web forms.
' Create a ReportDocument object for the report you want to cache.
' In the ObjectCreating event of the CrpeDataSource (CrystalReportSource) control, 
' assign the ReportDocument to the ObjectInstance property of the e object parameter of the ObjectCreating event.
'
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp") > _
Public Class CachedARDownpaymentInvoiceReport
  Inherits System.ComponentModel.Component
  Implements ICachedReport

  ''' <summary>
  ''' Calls only the Component base constructor with no container, so Site stays Nothing until a
  ''' designer or container sites this component.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' The ICachedReport member is implemented as a read/write property, but the setter below is
  ''' empty. Setting False from the designer or from code leaves caching enabled.
  ''' </summary>
  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      ' This hard-coded True is the only switch for caching this report. To stop caching it,
      ' change this line or override the property in a subclass.
      Return True
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property

  ''' <summary>
  ''' The getter is fixed at False and the setter keeps nothing, so this report does not share
  ''' database logon info however the property is set.
  ''' </summary>
  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  ''' <summary>
  ''' Browsable(True) keeps CacheTimeOut visible in the property grid. A value typed there is still
  ''' discarded by the empty setter.
  ''' </summary>
  <BrowsableAttribute(True)> _
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      ' The timeout comes from a shared constant rather than a per-class value. Editing
      ' CachedReportConstants.DEFAULT_TIMEOUT changes the expiry of every wrapper in this file at
      ' once.
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal value As System.TimeSpan)
    End Set
  End Property

  ''' <summary>
  ''' Each call returns a new, unloaded report instance. Any reuse between requests comes from
  ''' whatever caches the result, not from this method.
  ''' </summary>
  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

    Dim rpt As New ARDownpaymentInvoiceReport()
    ' Passing on the wrapper's Site ties the report to the same designer or container services.
    ' When the wrapper is unsited this copies Nothing.
    rpt.Site = Me.Site
    Return rpt

  End Function

  ''' <summary>
  ''' The request argument is never read, and Nothing is returned. No request-specific key is
  ''' contributed, so two requests cannot be told apart by this method.
  ''' </summary>
  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    key = Nothing
    Return key
  End Function

End Class
''' <summary>
''' Same pattern as the wrapper above, with ARCreditMemoReport as the report produced.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp") > _
Public Class CachedARCreditMemoReport
  Inherits System.ComponentModel.Component
  Implements ICachedReport

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      ' Caching stays on for credit memos, because only this getter decides it.
      Return True
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property

  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  <BrowsableAttribute(True)> _
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      ' Shares the same constant timeout as the other wrappers, so credit memos expire on the same
      ' schedule.
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal value As System.TimeSpan)
    End Set
  End Property

  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

    ' A new ARCreditMemoReport is built on every call. No instance is kept in a field of this
    ' component.
    Dim rpt As New ARCreditMemoReport()
    rpt.Site = Me.Site
    Return rpt

  End Function

  ''' <summary>
  ''' Returning Nothing regardless of request matches every other wrapper here. Keying by request
  ''' data would require building a string from request in this method.
  ''' </summary>
  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    key = Nothing
    Return key
  End Function

End Class
''' <summary>
''' Wrapper producing CancelledRefundVoidedReportItems. It is configured identically to the others,
''' including the ignored setters.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp") > _
Public Class CachedCancelledRefundVoidedReportItems
  Inherits System.ComponentModel.Component
  Implements ICachedReport

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      Return True
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property

  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      ' Logon sharing is off here too, and the empty setter below cannot turn it on.
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  <BrowsableAttribute(True)> _
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal value As System.TimeSpan)
    End Set
  End Property

  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

    Dim rpt As New CancelledRefundVoidedReportItems()
    ' The Site assignment happens before returning, so the caller receives a report already
    ' attached to this component's site.
    rpt.Site = Me.Site
    Return rpt

  End Function

  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    key = Nothing
    Return key
  End Function

End Class
''' <summary>
''' Wrapper producing PurchaseReturnReport. Only the type created in CreateReport distinguishes it
''' from its neighbours.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp") > _
Public Class CachedPurchaseReturnReport
  Inherits System.ComponentModel.Component
  Implements ICachedReport

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      Return True
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property

  ''' <summary>
  ''' Like every wrapper here, this ShareDBLogonInfo reports False whatever value was assigned.
  ''' </summary>
  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  <BrowsableAttribute(True)> _
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal value As System.TimeSpan)
    End Set
  End Property

  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

    ' PurchaseReturnReport is returned typed as ReportDocument, which is what
    ' ICachedReport.CreateReport requires.
    Dim rpt As New PurchaseReturnReport()
    rpt.Site = Me.Site
    Return rpt

  End Function

  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    key = Nothing
    Return key
  End Function

End Class
''' <summary>
''' Wrapper producing a CoFv2 report, with the same fixed caching answers.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp") > _
Public Class CachedCoFv2
  Inherits System.ComponentModel.Component
  Implements ICachedReport

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      Return True
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property

  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  <BrowsableAttribute(True)> _
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      ' Same shared timeout constant. Giving CoFv2 its own expiry would mean returning a different
      ' TimeSpan here.
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal value As System.TimeSpan)
    End Set
  End Property

  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

    Dim rpt As New CoFv2()
    rpt.Site = Me.Site
    Return rpt

  End Function

  ''' <summary>
  ''' The customized key is always Nothing, as in the other wrappers.
  ''' </summary>
  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    key = Nothing
    Return key
  End Function

End Class
''' <summary>
''' Wrapper producing DailySummaryReport.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp") > _
Public Class CachedDailySummaryReport
  Inherits System.ComponentModel.Component
  Implements ICachedReport

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      ' Caching is fixed on for the daily summary.
      Return True
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property

  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  <BrowsableAttribute(True)> _
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal value As System.TimeSpan)
    End Set
  End Property

  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

    ' A new DailySummaryReport is created on every call, with the Site copied on the next line.
    Dim rpt As New DailySummaryReport()
    rpt.Site = Me.Site
    Return rpt

  End Function

  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    key = Nothing
    Return key
  End Function

End Class
''' <summary>
''' Wrapper producing DeliveryListReport, the last of the seven. Its members match the others line
''' for line.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp") > _
Public Class CachedDeliveryListReport
  Inherits System.ComponentModel.Component
  Implements ICachedReport

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      ' Fixed True, like every IsCacheable in this file.
      Return True
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property

  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  <BrowsableAttribute(True)> _
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      ' Expiry follows the same shared constant as the other six wrappers.
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal value As System.TimeSpan)
    End Set
  End Property

  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

    ' Builds the DeliveryListReport that this wrapper hands out. Its Site is set before it is
    ' returned.
    Dim rpt As New DeliveryListReport()
    rpt.Site = Me.Site
    Return rpt

  End Function

  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    Dim key As String
    ' Nothing is assigned and returned without using request, so no custom cache key is produced
    ' for delivery lists.
    key = Nothing
    Return key
  End Function

End Class
