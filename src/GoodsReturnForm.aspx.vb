' Declares the server controls and access state of a web page whose partial parts can bind and
' handle them.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports QCore

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets other parts of this partial class attach handlers through Handles clauses.
    ''' </summary>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtVendorCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtVendorName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboDocType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents UpdatePanelTransDate As Global.System.Web.UI.UpdatePanel
    Protected WithEvents txtDeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtVendorRefNo As Global.System.Web.UI.WebControls.TextBox

    Dim mModuleAccess As QAccess.UserAccess.AccessType
    ''' <summary>
    ''' Built with each page object, and ASP.NET creates a new page object per request.
    ''' </summary>
    Dim QUserAccess As New QAccess.UserAccess

    ''' <summary>
    ''' Empty body; the access object's initializer still runs within this constructor.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
