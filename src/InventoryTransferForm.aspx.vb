' Declares the server controls of a web page as protected WithEvents fields, plus two fields for a
' user-access check and an empty public constructor. Because the class is Partial, these members
' join the other declarations of the same class. When the page builds its control tree, ASP.NET
' assigns each field the markup control whose ID matches, so the fields are Nothing before that.
' WithEvents lets Handles clauses elsewhere in the class bind to these controls' events. Two
' UpdatePanel fields let parts of the page refresh by partial postback.
Partial Public Class InventoryTransferForm
    Inherits System.Web.UI.Page

    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' CalendarExtender comes from AjaxControlToolkit, so that library must be referenced for the
    ''' page to compile and render.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtRow As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDimCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboFromWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboToWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemSerialNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItemBySerial As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblTotalQty As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrfNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNoofBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAsDraft As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' These two fields are HTML server controls rather than WebControls, so they render as plain
    ''' HTML elements that the server can still read and change.
    ''' </summary>
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Controls inside an UpdatePanel refresh on an asynchronous postback without reloading the
    ''' whole page.
    ''' </summary>
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemLineID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ListBox1 As Global.System.Web.UI.WebControls.ListBox

    ''' <summary>
    ''' A class-level Dim is Private, so only this class can use this field, and it is not assigned
    ''' here.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' The page framework creates a new page object for each request, so this UserAccess instance
    ''' is created afresh on every request and is never shared between users.
    ''' </summary>
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' The framework builds the page through this parameterless constructor, so it must stay public
    ''' and take no arguments.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
