' Declares the page's user-access fields, which are created anew with each request's page
' instance.
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports QCore
Imports VBDBHelper
Imports System.Net.Mail
Imports BeldeTix.FileStorageMod
Imports Newtonsoft.Json

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the enum's default value until some code assigns it.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Private QUserAccess As New QCore.QAccess.UserAccess
End Class
