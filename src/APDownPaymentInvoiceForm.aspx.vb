' Declares a Web Forms page class derived from System.Web.UI.Page, along with the server controls
' it exposes as Protected WithEvents fields and two private fields for module access. The controls
' form a header of text boxes, drop-down lists and calendar extenders, a GridView of lines with
' apply and edit buttons, a block of amount text boxes, a row of command buttons, and search lists
' wrapped in UpdatePanels. The class body holds only declarations and an empty constructor. The
' fields give the class typed references to the controls, and WithEvents lets its methods bind to
' their events through Handles clauses.
Imports System.Data.SqlClient
Imports QCore.QParameters
Imports VBDBHelper.wwDbDataTypes
Imports QCore
Imports QCore.QParameters.QParameter
Imports QCore.QParameters.BetweenParameter
Imports QCore.QParameters.Operations

Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are Protected rather than Private because ASP.NET compiles the page markup into
    ''' a class derived from this one. That class assigns each declared control to the field whose
    ''' name matches the control's ID, so renaming a field without changing its ID breaks the link.
    ''' </summary>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCustomerCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCustomerName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' A CalendarExtender attaches a pop-up date picker to the TextBox named by its TargetControlID
    ''' property, which is not set in this class.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboPaymentTerms As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' An UpdatePanel refreshes only its own content on an asynchronous postback. This needs a
    ''' ScriptManager on the page.
    ''' </summary>
    Protected WithEvents UpdatePanelTransDate As Global.System.Web.UI.UpdatePanel
    Protected WithEvents txtDeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtCustomerRefNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender3 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents AddItemLink As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' GridView rows exist only after data binding. Code that reads or edits rows must run after
    ''' the grid is bound on each request where its rows are needed.
    ''' </summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents cbosalesPerson As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalQty As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDPM As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTotalBeforeDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDownPaymentPercent As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnApplyDP As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtDownPayment As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWtaxAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTotalPaymentDue As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAppliedAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBalance As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFreight As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents uploadModal As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCopyFrom As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' HtmlButton and HtmlGenericControl are HTML server controls, so their properties map directly
    ''' onto the attributes of the rendered tag.
    ''' </summary>
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchCustomer As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchCustomer As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCustomer As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCustomerList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtFindTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUoM As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtQty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSaveEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' A FileUpload's posted file is not sent on an asynchronous UpdatePanel postback. The control
    ''' that submits the file must cause a full postback for the file to arrive.
    ''' </summary>
    Protected WithEvents FileUploadAttatchement As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents UploadFileAttachment As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvlistFileAttachment As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' This field has no initializer, so it holds its type's default value until code assigns it.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' ASP.NET creates a new page object for each request. As a result, this UserAccess instance is
    ''' created once per request and is not shared between users or postbacks.
    ''' </summary>
    Private QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Field initializers, including the one creating QUserAccess, run after the base Page
    ''' constructor and before this empty body.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
