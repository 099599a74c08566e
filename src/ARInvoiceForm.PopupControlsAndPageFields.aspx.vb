Imports VBDBHelper
Imports QCore
Imports QCore.Utilities
Imports QCore.QAccess
Imports QCore.QAccess.UserAccess
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each WithEvents field here is filled by the page framework with the server control whose ID
    ''' matches the field name. Renaming a field without renaming that control leaves the field
    ''' Nothing, and any Handles clause on it stops firing.
    ''' </summary>
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    ''' <summary>
    ''' GridView events such as row commands and paging reach handlers only because the field is
    ''' WithEvents. Rebinding the grid's data must happen in the same request as the event, since
    ''' page fields keep nothing between postbacks.
    ''' </summary>
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnChoose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblUOMPop As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemLineID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemsPerUnitPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblUoMSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' An UpdatePanel redraws only its own region on an asynchronous postback. Changes made to
    ''' controls outside it, such as the search textbox above, reach the browser only on a full
    ''' postback or if their own panel is updated too.
    ''' </summary>
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' The posted form restores a TextBox's Text on each postback, so the remarks typed here can be
    ''' read in a click handler for btnForApproval even though the field itself is new each request.
    ''' </summary>
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchWarranty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchWarranty As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelWarranty As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvWarranty As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents gvInvoiceSchedule As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents gridDP As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyDp As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' HtmlGenericControl wraps a plain HTML element marked runat="server". Setting its Visible to
    ''' False leaves the element and everything inside it, including lblWTMessage, out of the
    ''' rendered page.
    ''' </summary>
    Protected WithEvents divWTMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblWTMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridWT As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' HtmlButton raises ServerClick rather than Click, so a handler must name
    ''' btnWTAddWTax.ServerClick, unlike the WebControls buttons around it.
    ''' </summary>
    Protected WithEvents btnWTAddWTax As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnApplyWTAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnWTClose As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents txtSearchWTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchWTax As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelWTax As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvWTaxList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelectWTax As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchSO As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchSOTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFromSO As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFromSO As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Class-level Dim is Private, and both names share the one As String. Each request gets a new
    ''' page instance, so on every postback these start as Nothing and keep no value from the
    ''' previous request unless they are set again.
    ''' </summary>
    Dim g_TableName As String

#Region "CheckAccess"
    ''' <summary>
    ''' Like the table names, these access fields exist only for one request. Anything read from
    ''' them must be assigned earlier in the same request, because nothing carries over from a
    ''' previous postback.
    ''' </summary>
    Dim mModuleAccess As AccessType
    ''' <summary>
    ''' This field holds Nothing until it is assigned in the current request, so a member call on it
    ''' before then throws a NullReferenceException. mModuleAccess likewise starts at the default
    ''' value of AccessType.
    ''' </summary>
    Dim QUserAccess As UserAccess

#End Region

End Class
