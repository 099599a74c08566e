' Offers the CRPurchaseReport document to ICachedReport callers with settings fixed in code:
' always cacheable, never sharing database logon, using the common default timeout and no custom
' key. CreateReport builds a separate document each time it is called. Assigning any property has
' no effect, since each setter is empty.
Imports System
Imports System.ComponentModel

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared


'''<summary>
'''This is a cached report based on the report document CRPurchaseReport.
'''</summary>
Public Class CachedCRPurchaseReport
	Inherits ComponentModel.Component
	Implements ICachedReport

	Public Sub New()
	End Sub

	<Browsable(False)> _
	Public Overridable Property [ShareDBLogonInfo]() As Boolean Implements ICachedReport.ShareDBLogonInfo
		Get
			Return False
		End Get
		Set(ByVal value As Boolean)
		End Set
	End Property

	<Browsable(False)> _
	Public Overridable Property [IsCacheable]() As Boolean Implements ICachedReport.IsCacheable
		Get
			Return True
		End Get
		Set(ByVal value As Boolean)
		End Set
	End Property

   ''' <summary>
   ''' Ignores the request and returns Nothing whatever is passed in.
   ''' </summary>
   Public Overridable Function [GetCustomizedCacheKey](ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing

        Return key
    End Function

    Public Overridable Function [CreateReport]() As ReportDocument Implements ICachedReport.CreateReport
        Dim cachedPurchaseReport As New CRPurchaseReport()
        ' Passes this component's Site on to the new document before returning it.
        cachedPurchaseReport.Site = Site
        Return cachedPurchaseReport
	End Function

	<Browsable(False)> _
	Public Overridable Property [CacheTimeOut]() As TimeSpan Implements ICachedReport.CacheTimeOut
		Get
			Return CachedReportConstants.DEFAULT_TIMEOUT
		End Get
		Set(ByVal value As TimeSpan)
		End Set
	End Property

End Class
