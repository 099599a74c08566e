Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine


''' <summary>
''' Represents a definition of a cachable Report object.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")> _
Public Class CachedDTR
    Inherits Component
    Implements ICachedReport


    ''' <summary>
    ''' Gets a value indicating whether the report is ready to be cached.
    ''' </summary>
    ''' <value>A boolean value that tells whether the report is ready to be cached.</value>
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' Always True. The empty setter discards any assigned value.
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the cached instances of a report can be shared between different users.
    ''' </summary>
    ''' <value>A boolean value that denotes whether report object can be shared between different users.</value>
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            ' Must stay False, because daily time records are never shared between users. The
            ' setter is empty, so sharing cannot be enabled at run time.
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Gets the report timeout period for a cached report. This refers to the amount of time that a report can remain in the cache before it is refreshed. 
    ''' </summary>
    ''' <value>The default cache timeout.</value>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            ' The timeout is always the library default, because assignments are ignored.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal Value As TimeSpan)
        End Set
    End Property

    ''' <summary>
    ''' Create created report object
    ''' </summary>
    ''' <returns>Created report object</returns>
    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        ' Every call builds a fresh DTR, and no instance is kept here between calls.
        Dim report As DTR = New DTR()
        ' The new report takes this component's site, so it sits in the same container as its
        ' cache wrapper.
        report.Site = Me.Site
        Return report
    End Function


    ''' <summary>
    ''' Get the key to retrieve the cached instances of the report object.
    ''' </summary>
    ''' <param name="request">This parameter contains the current request context.</param>
    ''' <returns>The key to retrieve from Cache.</returns>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        ' No custom key is built here. The request context is never read, and the caller always
        ' receives Nothing.
        Dim key As String = Nothing
        Return key
    End Function
End Class
