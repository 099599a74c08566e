' Declares the server-side fields of a web form for entering purchase quotations, plus two
' table-name strings and an empty constructor. The fields cover vendor and document details, dates
' with pop-up calendars, currency and exchange rate, a line-item grid, totals, action buttons,
' search grids for vendors, items, transactions and dimensions, and a file upload with its own
' grid. The ASP.NET page framework fills each control field from the markup on every request.
' Event handlers in the same partial class then read and write these controls during the page life
' cycle.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Web.UI

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each control field is Protected so ASP.NET can assign to it the markup control with the
    ''' matching ID, and WithEvents lets handlers attach with Handles clauses. These fields are
    ''' Nothing while the constructor runs and only hold controls once the control tree is built.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtvendorCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchvendor As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtvendorName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' A CalendarExtender gives a client-side date picker that writes the chosen date into a
    ''' TextBox as text, so server code reading a date from a text box must parse that string.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboPaymentTerms As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' An UpdatePanel refreshes only its own region on postbacks from controls inside it, which
    ''' needs a ScriptManager on the page. Server code changing controls outside the panel during
    ''' such a postback is not sent back to the browser.
    ''' </summary>
    Protected WithEvents UpdatePanelTransDate As Global.System.Web.UI.UpdatePanel
    Protected WithEvents txtDeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtvendorRefNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender3 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboDocType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCurrency As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtExchangeRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRow As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDimCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents AddItemLink As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' A GridView keeps its rows in view state only after DataBind, so the grid must be rebound
    ''' whenever its data source changes.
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
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtSearchvendor As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchvendor As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelvendor As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvvendorList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtItemCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUoM As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtQty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnSaveEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtFindTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' A FileUpload control posts its file only on a full postback, not a partial one from inside
    ''' an UpdatePanel, unless a postback trigger is set for the upload button.
    ''' </summary>
    Protected WithEvents FileUploadAttatchement As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents UploadFileAttachment As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvlistFileAttachmentPOForm As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Class-level Dim makes these Private instance fields, so each request's new page instance
    ''' starts from these literals. The two strings must match actual table names in the database.
    ''' </summary>
    Dim g_TableName As String = "purchasequotationh"
    Dim g_TableNameLine As String = "purchasequotationl"

    ''' <summary>
    ''' ASP.NET creates the page through this public parameterless constructor on each request. The
    ''' field initializers above run inside it before its empty body, so both table names are set
    ''' before any page event.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
