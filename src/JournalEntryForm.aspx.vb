' Declares the server controls and per-request state of a web page for entering a transaction of
' debit and credit lines. The page has header fields with three calendar-backed dates, a currency
' and exchange rate, a line grid with buttons to add lines, and buttons to save as draft, post,
' cancel or send for approval. Customer, item and dimension lookups each pair a search box and
' button with a grid inside an UpdatePanel, so a search refreshes only that panel. The class-level
' fields hold the table names, an access setting, a user-access helper and running debit and
' credit totals.
Imports System.Data
Imports System.Data.SqlClient
Imports QCore.QAccess.UserAccess
Imports VBDBHelper
Imports QCore

Partial Class JournalEntryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each Protected WithEvents field is bound to the markup control with the same ID, and
    ''' WithEvents lets handlers attach to it with Handles clauses, so renaming a field without its
    ''' markup ID breaks that binding.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtOrigin As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblTransID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtOriginNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPostingDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The three CalendarExtender controls come from the AJAX Control Toolkit and add a pop-up date
    ''' picker to a text box.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtTransNo2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDueDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboTemplateType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender3 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboCurrency As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtExchangeRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRef1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRow As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDimCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRef2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRef3 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddGL As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddBP As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAsDraft As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' These are HTML server controls rather than web controls, so the page can reach a plain
    ''' button and list element from code.
    ''' </summary>
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtSearchCustomer As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchCustomer As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Each UpdatePanel lets its search grid post back partially, without reloading the rest of the
    ''' form.
    ''' </summary>
    Protected WithEvents UpdatePanelCustomer As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCustomerList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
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
    ''' The header and line table names are instance fields rather than constants, so each page
    ''' object holds its own copy.
    ''' </summary>
    Dim g_TableName As String = "JEH"
    Dim g_TableNameLine As String = "JEL"

    ''' <summary>
    ''' Nothing until assigned, so code must set it before reading from it.
    ''' </summary>
    Private mDtTable As DataTable
    Private mModuleAccess As AccessType
    Dim QUserAccess As New QAccess.UserAccess
    ''' <summary>
    ''' The totals are instance fields set to zero when the page object is built, and nothing here
    ''' carries them across postbacks.
    ''' </summary>
    Dim totalDebit As Double = 0
    Dim totalCredit As Double = 0
    Dim totalDebitFC As Double = 0
    Dim totalCreditFC As Double = 0
    ''' <summary>
    ''' TryCast gives Nothing instead of throwing when the view state entry is missing or is not a
    ''' DataTable.
    ''' </summary>
    Dim postviewstate As DataTable = TryCast(ViewState("dt"), DataTable)

    ''' <summary>
    ''' Visual Basic runs the field initializers above inside this constructor, after the base Page
    ''' constructor.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
