Imports System.ComponentModel
Imports System.Drawing
''' <summary>
''' Cached report source for the PurchaseOrderSummary document. The report engine calls CreateReport
''' to obtain the instance it caches.
''' </summary>
<ToolboxBitmapAttribute(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedPurchaseOrderSummary
  Inherits System.ComponentModel.Component
  Implements CrystalDecisions.ReportSource.ICachedReport

#Region "ICachedReport interface implementation"
  'Gets or sets a value indicating whether the report job
  'handler should cache pages so that when a page is
  'requested, the job handler does not have to repaginate.
  Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
    Get
      ' Always True. The setter ignores its value, so assigning False does not turn caching off.
      Return True
    End Get
    Set(ByVal Value As Boolean)
      '     optional property. use it if you want to provide control over caching
      '     and remove the set block if you want to always cache
    End Set
  End Property
  'Gets or sets a value indicating whether the ReportSource
  'needs the database login information to be specified per
  'specific database table.
  'Setting ShareDBLogonInfo property to true will result in
  'faster logon as the Report Application Server will be
  'able to use the cached tables from previous instance of
  'the report. However, if you are using different databases
  'for the cached report then set the
  'ShareDBLogonInfo to false.
  Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
    Get
      ' Always False, so logon information is applied per table rather than shared with a previous
      ' cached instance. Assigning a value has no effect.
      Return False
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property

  'Gets or sets the time span, which specifies how long
  'this cached report instance can stay in the cache on the
  'Report Application Server without being accessed before
  'becoming eligible for cleanup.
  Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
    Get
      ' Always the library default timeout. The setter ignores its value.
      Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set(ByVal Value As TimeSpan)
    End Set
  End Property
  'Called by the RAS to retrieve the instance of the Report
  'Document that needs to be cached. In this function
  'user creates an instance of their strongly typed Report
  'Document class, set database location, any parameter
  'fields and/or selection formula if required and
  'return that instance.
  Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
    ' A new document is created on every call. It is given this component's Site.
    Dim rptDoc As New PurchaseOrderSummary
    rptDoc.Site = Site
    Return rptDoc
  End Function
  'Called by the RAS to get the cache key in GUID format.
  'This will be used by the RAS to store and locate the
  'instance of the CachedReport in the cache.
  Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
    ' Always Nothing for every request, so no request-specific key is supplied.
    Dim key As String = Nothing
    Return key
  End Function


#End Region
End Class
