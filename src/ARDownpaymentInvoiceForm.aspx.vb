' Declares the server controls and per-request fields of an ASP.NET page class, with no methods of
' its own.
Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets a method bind to this control's events through a Handles clause; ASP.NET
    ''' assigns each such field from the markup control whose ID matches its name.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Nothing assigns this here, so it holds the enum's default value until code sets it.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' ASP.NET builds a new page object for each request, so each request gets its own instance.
    ''' </summary>
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' These two table names differ only in their last letter.
    ''' </summary>
    Dim g_TableName As String = "ardownpaymentinvoiceh"
    Dim g_TableNameLine As String = "ardownpaymentinvoicel"

End Class
