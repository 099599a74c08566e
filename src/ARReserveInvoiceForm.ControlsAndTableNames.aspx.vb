Imports QCore, QCore.QFields, QCore.QConstants
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports vb = Microsoft.VisualBasic

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    '''<summary>
    '''tdMain control.
    '''</summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''lblApprovalStatus control.
    '''</summary>
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAddedByUser control.
    '''</summary>
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblStatus control.
    '''</summary>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCustomerCode control.
    '''</summary>
    Protected WithEvents txtCustomerCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lnkSearchCustomer control.
    '''</summary>
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''txtTransNo control.
    '''</summary>
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UpdatePanelItem control.
    '''</summary>
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''gvItemList control.
    '''</summary>
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''btnSelect control.
    '''</summary>
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtSearchDimension control.
    '''</summary>
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSearchDimension control.
    '''</summary>
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UpdatePanelDimension control.
    '''</summary>
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''gvDimensionList control.
    '''</summary>
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''txtApprovalRemarks control.
    '''</summary>
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnForApproval control.
    '''</summary>
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''gvInvoiceSchedule control.
    '''</summary>
    Protected WithEvents gvInvoiceSchedule As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''gridDP control.
    '''</summary>
    Protected WithEvents gridDP As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''btnApplyDp control.
    '''</summary>
    Protected WithEvents btnApplyDp As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Starts at the zero value of AccessType until something assigns it. ASP.NET creates a new
    ''' page object for every request, postbacks included, and plain fields are not kept in view
    ''' state. So this value has to be set again on each request, and nothing read from it carries
    ''' over from the last one.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' A new instance is made each time the page object is built, which happens once per request.
    ''' Any state it holds ends when the request ends and is never shared between users or between
    ''' postbacks.
    ''' </summary>
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' These table names are instance fields, not constants. Changing one affects only the current
    ''' request's page object and leaves other requests untouched. The default is restored on the
    ''' next request.
    ''' </summary>
    Dim g_TableName As String = "invoiceh"
    Dim g_TableNameLine As String = "invoicel"

    ''' <summary>
    ''' ASP.NET creates the page through a parameterless constructor, so this one must stay public
    ''' and take no arguments. The field initializers above run before its body, so the table names
    ''' and the access object already exist here. Page controls and request data are not yet ready
    ''' at this point, so work that needs them belongs in page events rather than in this body.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
