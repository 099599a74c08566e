Imports VBDBHelper
Imports System
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports QCore.QAccess
Imports QCore
Imports System.Web.UI.HtmlControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each control field's name must match the control ID in the markup. ASP.NET assigns the field
    ''' by that name, so renaming either side alone leaves the field Nothing. WithEvents lets
    ''' Handles clauses on this class attach to the control's events.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    ''' <summary>
    ''' Label.Text is written to the page without HTML encoding. Any text set here from stored or
    ''' typed data should be encoded first.
    ''' </summary>
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' TextBox.Text is a String that is empty, never Nothing, when the box was left blank. Lookups
    ''' keyed on it must treat "" as no entry.
    ''' </summary>
    Protected WithEvents txtCustomerCode As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' This is an HtmlAnchor, not a WebControls link, so its server-side event is ServerClick
    ''' rather than Click.
    ''' </summary>
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCustomerName As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Date text arrives exactly as the browser sent it. Parsing it without an explicit format
    ''' depends on the server thread's culture, so the same text can give different dates or fail.
    ''' </summary>
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' A CalendarExtender runs only in the browser and raises no server events. The TextBox it
    ''' fills is named by its TargetControlID in markup, not by this declaration.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    ''' <summary>
    ''' DropDownList.SelectedValue is an empty string when the list has no items. Setting it to a
    ''' value that is not among the items throws ArgumentOutOfRangeException.
    ''' </summary>
    Protected WithEvents cboPaymentTerms As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Controls inside an UpdatePanel are refreshed by partial postbacks. The full page lifecycle
    ''' still runs on the server, so page-level code executes for every asynchronous request.
    ''' </summary>
    Protected WithEvents UpdatePanelTransDate As Global.System.Web.UI.UpdatePanel
    ''' <summary>
    ''' The server reads this date text like any other TextBox, so the same culture and empty-string
    ''' rules apply.
    ''' </summary>
    Protected WithEvents txtDeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtCustomerRefNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender3 As Global.AjaxControlToolkit.CalendarExtender
    ''' <summary>
    ''' Items added in code are kept across postbacks by view state. Rebinding the list on a
    ''' postback before the event handlers run resets the user's choice to the first item.
    ''' </summary>
    Protected WithEvents cboDocType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCurrency As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboWarehouse As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Numeric entries here are text. Decimal.Parse throws on empty or non-numeric input, while
    ''' Decimal.TryParse returns False and leaves the result at zero.
    ''' </summary>
    Protected WithEvents txtExchangeRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRow As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDimCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboDefVatInc As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Button.Click runs after Page_Load on a postback, so page-load code sees the posted values
    ''' before any click handler changes them.
    ''' </summary>
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemSerialNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItemBySerial As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' After a postback, GridView rows are rebuilt from view state only if the grid was data-bound
    ''' on an earlier request. Calling DataBind again replaces the rows and drops values typed into
    ''' row controls that were not yet read.
    ''' </summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' A click handler here runs only if the button is rendered and enabled. Hiding or disabling it
    ''' on the server stops its postback from being raised.
    ''' </summary>
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtDocCurrency As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' This field name starts in lower case, unlike the other combo boxes. Code and markup must use
    ''' this exact spelling.
    ''' </summary>
    Protected WithEvents cbosalesPerson As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalQty As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' This box holds a computed figure as text. Reading it back for further arithmetic means
    ''' parsing a formatted string, so the display format must stay parseable.
    ''' </summary>
    Protected WithEvents txtTotalBeforeDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWTaxLiableGross As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWTaxLiableNet As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFreight As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWtaxAmount As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' When a TextBox is ReadOnly, text changed by client script is not loaded back into Text on
    ''' postback. Totals shown this way must be recomputed on the server rather than read back.
    ''' </summary>
    Protected WithEvents txtTotalPaymentDue As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDownPayment As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBalance As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Setting a Panel's Visible to False leaves it and all its children out of the rendered HTML.
    ''' Client script then cannot find those controls, and their buttons cannot post.
    ''' </summary>
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAsDraft As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCopyFrom As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCopyFromReturn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' This is an HtmlButton, so a handler must use ServerClick; a Click handler written for a
    ''' WebControls Button will not compile against it.
    ''' </summary>
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    ''' <summary>
    ''' HtmlGenericControl renders whatever tag the markup gives it. InnerText is HTML-encoded, but
    ''' InnerHtml is written as is.
    ''' </summary>
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Setting Visible to False on a server-side table cell removes the whole td element, which can
    ''' shift the table layout.
    ''' </summary>
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    ''' <summary>
    ''' ASP.NET does not recreate controls added to this Panel at run time on postback. Code must
    ''' add them again each request, with the same IDs, before posted values are loaded.
    ''' </summary>
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtSearchCustomer As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchCustomer As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' A partial postback re-renders only the content of the UpdatePanels being refreshed. Server
    ''' changes to controls outside them do not reach the browser.
    ''' </summary>
    Protected WithEvents UpdatePanelCustomer As Global.System.Web.UI.UpdatePanel
    ''' <summary>
    ''' A GridView's RowCommand passes CommandArgument as a string. Handlers must convert it before
    ''' using it as a row index or key.
    ''' </summary>
    Protected WithEvents gvCustomerList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtFindTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtFindTransNoReturn As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNoReturn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFromReturn As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFromReturn As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblUOMPop As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' A TextBox that carries a value between requests is posted like any other field, so the
    ''' browser can change it before submit.
    ''' </summary>
    Protected WithEvents txtItemLineID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemsPerUnitPop As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Values placed here cross the round trip as plain posted text and must be validated again
    ''' when read.
    ''' </summary>
    Protected WithEvents txtString As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNumber As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtOperation As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAutoCreate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtQtyPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSerialNoPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtExpirationDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender4 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' An UpdatePanel with UpdateMode set to Conditional refreshes only when one of its triggers
    ''' fires or Update is called. With Always, it refreshes on every postback.
    ''' </summary>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    ''' <summary>
    ''' GridView.DataKeys holds values only for the fields named in DataKeyNames. It is indexed by
    ''' row position on the current page, not across all pages.
    ''' </summary>
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblUoMSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnSerialPopCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSerialPopClose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Controls inside this panel refresh without a full page reload, but the whole page lifecycle
    ''' still runs on the server.
    ''' </summary>
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Hiding this element on the server removes it from the HTML, so client script that later
    ''' shows it will find nothing.
    ''' </summary>
    Protected WithEvents divWTMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblWTMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridWT As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' These two HtmlButton controls also raise ServerClick, unlike the WebControls buttons next to
    ''' them.
    ''' </summary>
    Protected WithEvents btnWTAddWTax As Global.System.Web.UI.HtmlControls.HtmlButton
    ''' <summary>
    ''' This is a WebControls Button and raises Click, unlike the HtmlButton controls declared
    ''' beside it.
    ''' </summary>
    Protected WithEvents btnApplyWTAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnWTClose As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents txtSearchWTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchWTax As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelWTax As Global.System.Web.UI.UpdatePanel
    ''' <summary>
    ''' If paging is enabled, a GridView shows only one page of its data source. Row indexes
    ''' therefore restart at zero on each page.
    ''' </summary>
    Protected WithEvents gvWTaxList As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' GridView.SelectedRow is Nothing while SelectedIndex is -1, so a handler for this button must
    ''' check it before reading any cell.
    ''' </summary>
    Protected WithEvents btnSelectWTax As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Class fields declared with Dim are Private, like this one. A new page instance is built for
    ''' every request, so these four fields start empty on each postback and must be set again
    ''' before use. View state does not keep them.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType

End Class
