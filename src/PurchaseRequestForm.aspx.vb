' Declares the server-side control references and two table-name fields for a purchase request
' entry page, as one part of the partial PurchaseRequestForm class derived from Page. ASP.NET
' builds the control tree from the page markup and assigns each Protected WithEvents field the
' control whose ID matches its name, so these fields are filled in after construction, not inside
' the constructor. WithEvents lets methods of this class bind to the controls' events through
' Handles clauses.
Imports Helper
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Web.Services
Imports System.Web
Imports System
Imports Newtonsoft.Json

Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each field name must stay identical to its control ID in the markup; renaming one without
    ''' the other leaves the field Nothing at runtime, and any code that touches it then throws a
    ''' NullReferenceException.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtUserCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchUser As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUserName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The three CalendarExtender fields are typed from the AjaxControlToolkit assembly, so that
    ''' library must stay referenced for the class to compile.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboDepartment As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtValidUntil As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtRefNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender3 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboDocType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCurrency As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtExchangeRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRow As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDimCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemSerialNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItemBySerial As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' A GridView keeps its rows across postbacks in view state only while view state is enabled
    ''' for it; if it is disabled, the grid comes back empty unless it is bound again on each
    ''' request.
    ''' </summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtDocCurrency As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBuyer As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTotalBeforeDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFreight As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTotalPaymentDue As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents uploadModal As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCopyFrom As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnDuplicate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtSearchUser As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchUser As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' UpdatePanel regions refresh through asynchronous partial postbacks, and these need a
    ''' ScriptManager on the page at runtime.
    ''' </summary>
    Protected WithEvents UpdatePanelvendor As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvUserList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtFindTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' A FileUpload delivers the posted file only on a full postback; inside an UpdatePanel the
    ''' file arrives empty unless the submitting button is registered as a postback trigger.
    ''' </summary>
    Protected WithEvents FileUploadAttatchement As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents UploadFileAttachment As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvlistFileAttachmentPOForm As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Dim at class level makes these Private instance fields. ASP.NET creates a new page object
    ''' for each request, so any reassignment lasts only for that request, and both fields start
    ''' again from these literals.
    ''' </summary>
    Dim g_TableName As String = "purchaserequesth"
    Dim g_TableNameLine As String = "purchaserequestl"

    ''' <summary>
    ''' ASP.NET creates the page through this public parameterless constructor on every request.
    ''' Field initializers such as the table names run before its empty body, while all control
    ''' fields are still Nothing at this point.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
