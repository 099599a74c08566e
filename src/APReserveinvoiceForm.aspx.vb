' Declares the server controls and per-instance settings of an ASP.NET page whose fields name the
' header and line tables of a reserve invoice, along with a user access object and access level.
Imports System.Data.OleDb
Imports QCore
Imports MySql.Data
Imports VB = Microsoft.VisualBasic
Imports Newtonsoft.Json

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets methods declared with Handles clauses receive these controls' events.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCustomerCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCustomerName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboPaymentTerms As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents UpdatePanelTransDate As Global.System.Web.UI.UpdatePanel
    Protected WithEvents txtDeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtCustomerRefNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox

    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' Created fresh with each page object, and ASP.NET builds a new page object per request, so
    ''' this instance is not shared between requests.
    ''' </summary>
    Private QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' A plain field rather than a constant, so each instance starts with this table name but can
    ''' reassign it.
    ''' </summary>
    Private g_TableName As String = "apreserveinvoiceh"
    Private g_TableNameLine As String = "apreserveinvoicel"

    ''' <summary>
    ''' The body is empty; the field initializers above run as part of construction.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
