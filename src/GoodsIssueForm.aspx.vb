' Declares the server-side fields for an ASP.NET page's controls and keeps a little per-request
' state. Each Protected WithEvents field is tied to the control with the same ID when the page is
' built, so handlers can attach to it with a Handles clause. The other fields hold a data table,
' an access level, an access helper, two table names and a list of strings. ASP.NET creates a new
' page object for every request, so none of these values carry over on their own.
Imports System.Data
Imports System.Data.SqlClient
Imports VBDBHelper.SQL
Imports QCore.QHelper.GlobalFunctions
Imports QCore.QHelper
Imports QCore.QAccess
Imports System.Web.UI

Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets methods here subscribe with Handles. If a field name does not match a
    ''' control ID, the field stays Nothing.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Attaches a client-side pop-up date picker to its target text box. The picked date still
    ''' reaches the server only as that text box's string value.
    ''' </summary>
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtDocumentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtRow As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDimCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboFromWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDocReference As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemSerialNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItemBySerial As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblTotalQty As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNoofBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAsDraft As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Plain HTML elements run at the server, exposing attributes and inner content rather than Web
    ''' control properties.
    ''' </summary>
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' A partial postback from an UpdatePanel redraws only its content, but the full page life
    ''' cycle still runs on the server.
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
    Protected WithEvents btnAddDimension As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Starts as Nothing on every request. It keeps no rows between postbacks unless it is reloaded
    ''' or stored elsewhere.
    ''' </summary>
    Private mDtTable As DataTable
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' A class-level Dim is a Private field, so each page instance creates its own UserAccess.
    ''' </summary>
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Fixed table name string used exactly as written. As an instance field, it starts with this
    ''' value on every request.
    ''' </summary>
    Dim g_TableName As String = "gissueh"
    Dim g_TableNameLine As String = "gissuel"

#Region "PopModal Declaration"
    ''' <summary>
    ''' Starts empty for each page instance, so entries added here are lost on the next postback
    ''' unless saved elsewhere.
    ''' </summary>
    Dim listSelected As List(Of String) = New List(Of String)()
#End Region

    ''' <summary>
    ''' The constructor has no body. The field initializers above still run when it is called,
    ''' before any page event.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
