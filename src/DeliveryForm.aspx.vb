Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports VB = Microsoft.VisualBasic

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Class-level Dim makes this field Private; it holds the enum default until assigned.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' ASP.NET creates a page object per request, so each request gets its own access object.
    ''' </summary>
    Private QUserAccess As New QCore.QAccess.UserAccess
    Private g_TableName As String = "deliveryh"
    Private g_TableNameLine As String = "deliveryl"

    ''' <summary>
    ''' Field initializers run before this empty body, so the fields above are already set.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
