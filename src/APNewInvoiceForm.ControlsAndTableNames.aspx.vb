' Declares the server controls of an invoice entry page as protected WithEvents fields, so the
' other partial parts of this class can read them and attach handlers with Handles clauses. When
' the page's control tree is built, ASP.NET assigns each field from the markup control whose ID
' matches the field name. A field renamed here without its markup ID stays Nothing, and code that
' touches it then fails at run time. Alongside the controls sit two table-name strings and a
' user-access helper that the rest of the class shares.
Imports Microsoft.VisualBasic
Imports QCore
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Web.Services
Imports System.Web.UI
Imports VBDBHelper
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports AjaxControlToolkit

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created once per page instance, so each request gets a new helper rather than sharing one
    ''' across requests.
    ''' </summary>
    Private QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' A class-level Dim is Private, so only this class's partial parts can read or reassign this
    ''' name; every new page object starts from this literal.
    ''' </summary>
    Dim g_TableName As String = "apinvoiceh"
    ''' <summary>
    ''' Paired with g_TableName above; both are plain strings, so nothing checks that the two names
    ''' match tables that actually exist.
    ''' </summary>
    Dim g_TableNameLine As String = "apinvoicel"

    ''' <summary>
    ''' Field initializers, including the two table names and the access helper, run inside this
    ''' constructor before its empty body. Adding code here therefore sees those fields already set.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' As a WithEvents field, it can be bound with Handles clauses in the other partial files as
    ''' well as this one.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtVendorCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchVendor As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtVendorName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Each CalendarExtender is paired in markup with a date text box. The three extenders here go
    ''' with the transaction, delivery and document dates, going by the order of the fields around
    ''' them.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboPaymentTerms As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' A partial-postback region, so changes to controls inside it can refresh without reloading
    ''' the whole page.
    ''' </summary>
    Protected WithEvents UpdatePanelTransDate As Global.System.Web.UI.UpdatePanel
    Protected WithEvents txtDeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtVendorRefNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender3 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboDocType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCurrency As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtExchangeRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRow As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDimCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboDefVatInc As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemSerialNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItemBySerial As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' The item grid; btnApplyChanges and btnEditList below are declared next to it as its edit
    ''' commands.
    ''' </summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtDocCurrency As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cbosalesPerson As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalQty As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTotalBeforeDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWTaxLiableGross As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWTaxLiableNet As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFreight As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWtaxAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTotalPaymentDue As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDownPayment As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBalance As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Groups the action buttons that follow, so code can show or hide them together as one panel.
    ''' </summary>
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents uploadModal As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAsDraft As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCopyFrom As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Unlike the Button fields, this is an HtmlButton, so its server events differ from the
    ''' WebControls Button events.
    ''' </summary>
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' The table cell and panel that hold the extra fields shown on the form.
    ''' </summary>
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' From here to hdnSelected, the controls make up a vendor lookup that refreshes inside
    ''' UpdatePanelVendor.
    ''' </summary>
    Protected WithEvents txtSearchVendor As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchVendor As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelVendor As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvVendorList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents hdnSelected As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' The search box, button, update panel and grid for finding existing transactions to copy
    ''' from.
    ''' </summary>
    Protected WithEvents txtFindTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView

End Class
