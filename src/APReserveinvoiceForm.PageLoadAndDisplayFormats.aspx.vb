' Code-behind for the A/P reserve invoice page. It declares the server controls, provides helpers
' that format numbers using patterns kept in session, and handles the page lifecycle. Init sets up
' the page display with the form title before Load runs. Load fills the payment terms, currency
' and main warehouse and loads the data only on the first request. On every request it hides the
' customer search link when the remarks mention "based". Session must hold the Q_FormatQty,
' Q_FormatPrice and Q_FormatPercent patterns before any display helper runs.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each field name must match the ID of a control in the page markup so it is bound to that
    ''' control, and WithEvents lets handlers in the class attach with Handles clauses.
    ''' </summary>
    Protected WithEvents CalendarExtender3 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboDocType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCurrency As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtExchangeRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents AddItemLink As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtDocCurrency As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cbosalesPerson As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalQty As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTotalBeforeDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDiscount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFreight As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTotalPaymentDue As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDownPayment As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBalance As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents uploadModal As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCopyFrom As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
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
    Protected WithEvents FileUploadAttatchement As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents UploadFileAttachment As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvlistFileAttachment As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Takes text rather than a Double, so the IsNumeric check stops CDbl from throwing on
    ''' non-numeric input, and such input yields an empty string. For example, with the pattern
    ''' "{0:N2}", the input "1234.5" gives "1,234.50" in an en-US culture. The session value must be
    ''' a composite format string, or String.Format throws.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim printQty As String = ""
        If IsNumeric(iValue) Then
            printQty = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
        Return printQty
    End Function

    ''' <summary>
    ''' Formats a price with the session pattern. For example, the pattern "{0:N4}" with 12.5 gives
    ''' "12.5000" in a culture that uses a period as the decimal separator.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim printPrice As String = ""
        If IsNumeric(iValue) Then
            printPrice = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        End If
        Return printPrice
    End Function

    ''' <summary>
    ''' The value is passed unscaled, so the pattern decides how it reads. With "{0:N2}%", 15 gives
    ''' "15.00%", while with "{0:P}" the same 15 would show as 1,500%.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim printPercent As String = ""
        If IsNumeric(iValue) Then
            printPercent = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
        Return printPercent
    End Function

    ''' <summary>
    ''' Init fires before Load, so the display setup for this title is done before any of the
    ''' first-request loading below.
    ''' </summary>
    Private Sub APReserveinvoiceForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("A/P Reserve Invoice")

    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This runs only on the first request, and postbacks keep the filled lists and loaded
        ' values through view state. Moving a call outside this block would reload data and
        ' discard the user's edits on every postback.
        If IsPostBack = False Then

            PopulatePayentTerms()
            PopulateCurrency()
            GetMainWarehouse()
            LoadData()

        End If


        ' This runs on every request, including postbacks, and ToUpper makes the match
        ' case-insensitive. For example, remarks of "Based on PO 12" become "BASED ON PO 12",
        ' where IndexOf returns 0, so the link is hidden. This code only ever hides the link and
        ' never shows it again.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style.Item("display") = "none"
        End If
    End Sub

End Class
