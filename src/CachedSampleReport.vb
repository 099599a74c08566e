Imports CrystalDecisions.ReportSource
Imports System.Drawing
''' <summary>
''' The toolbox icon is loaded as the embedded resource "report.bmp" from the Crystal Reports
''' assembly that defines ExportOptions, so no bitmap needs to ship with this project.
''' </summary>
<ToolboxBitmap(GetType(CrystalDecisions.[Shared].ExportOptions), "report.bmp")> _
Public Class CachedSampleReport
	Inherits System.ComponentModel.Component
	''' <summary>
	''' Sample cached report class. Use this as a starting point to put together your own 
    ''' customized report caching code that takes into account resources such as database
    ''' and file connections, available memory, report load, etc.
	'''
    ''' Instantiates the report object and obtains a customized cache key based on report 
    ''' parameters or other data.
	''' </summary>
	Implements ICachedReport

    ''' <summary>
    ''' Enables or disables report caching. True means complete caching feature is activated.
    ''' False means all caching is disabled.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
		Get
			' The setter ignores its value, so callers cannot switch caching off at runtime; only
			' changing this getter does.
			Return True
		End Get
        Set(Value As Boolean)
            'set method included for completeness's sake.
            'Set method does nothing in current release.
        End Set
    End Property

    ''' <summary>
    ''' If ShareDBLogonInfo property value is set to true, database logon information
    ''' will be passed from main report to all sub reports.
	''' </summary>
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
		Get
            'change the value to true to enable ShareDBLogonInfo
			Return False
		End Get
        Set(Value As Boolean)
            'set method included for completeness's sake.
            'Set method does nothing in current release.
        End Set
    End Property

	''' <summary>
	''' The length of time the report should be cached. If the CacheTimeOut property
	''' value is set to CachedReportConstants.DEFAULT_TIMEOUT, CachedReportConstants.DEFAULT_TIMEOUT
	''' will get passed to the report and, thereafter, to the ReportPageViewer,
	''' which will set the timeout value to 10 minutes, which is the timeout value coded into the
	''' ReportPageViewer. 
	''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
		Get
            'change the value to the length of time you would like for the report to be cached
			Return CachedReportConstants.DEFAULT_TIMEOUT
		End Get
        Set(Value As TimeSpan)
            'set method included for completeness's sake.
            'Set method does nothing in current release.
		End Set
	End Property

	''' <summary>
	''' Creates the report
	''' </summary>
    ''' <returns>Instance of report to be cached</returns>
    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements ICachedReport.CreateReport

		' Every call builds a fresh report, and any reuse between requests comes from the cache
		' that calls this method.
		Dim report As New SampleReport()

		' The report takes this component's container site, which is Nothing when the component
		' was never sited.
		report.Site = Me.Site

		' The caller owns the returned ReportDocument.
		Return report
	End Function

	''' <summary>
	''' Gets the customized portion of the key used to store the report in the cache.
	''' </summary>
	''' <param name="request">The report request</param>
    ''' <returns>A cache key, specific to a report's data or parameters, to be used in
    ''' addition to the report source name to store a report in the cache
	''' </returns>
    Public Overridable Function GetCustomizedCacheKey(request As CrystalDecisions.[Shared].RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
		'Based on the properties of the report request object passed in, return
		'the key to be used in caching the report in addition to the report source name.
		'For example, for some reports and environments it may be a concatenation of the
        'parameter field current values where, in other cases it may be the user name used to log
        'into the database or the database server name. 
        'A return value of Nothing/null means that the report source name 
        'should be used alone as the cache key.
        Dim key As String = Nothing

		' Because the key is always Nothing, all requests for this report source share one cache
		' entry whatever their parameters or user. Any parameter-driven report needs a real key
		' here.
		Return key
	End Function
End Class
