' Declares a web form page's server-side fields: WithEvents references to its labels, text boxes,
' buttons, update panels and grid views, and per-request state holding a data table, an access
' type, a user access object and two table names.
Imports System.Data
Imports System.Data.SqlClient
Imports vb = Microsoft.VisualBasic
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Math
Imports System.Net.Mail
Imports BeldeTix.modFunctions
Imports VBDBHelper.DBHelper
Imports System.Web.Services
Imports AjaxControlToolkit
Imports BeldeTix.ModGlobal.DocStatus
Imports QCore.QAccess
Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ASP.NET sets these fields by matching each name to a control ID in the page markup, so
    ''' renaming one without the markup leaves the field Nothing.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCustomerCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCustomerName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnChoose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchWarranty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchWarranty As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' An UpdatePanel refreshes only its own content through a partial postback.
    ''' </summary>
    Protected WithEvents UpdatePanelWarranty As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvWarranty As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCloseDocument As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCloseDocumentList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnCloseDocument As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Page instances are rebuilt for every request, so these fields start fresh on each postback.
    ''' </summary>
    Private mDtTable As DataTable
    Private mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Dim fields are Private and not Const, so code in the class can reassign these table names at
    ''' run time.
    ''' </summary>
    Dim g_TableName As String = "salesorderh"
    Dim g_TableNameLine As String = "salesorderl"

    ''' <summary>
    ''' ASP.NET creates the page through this parameterless constructor.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
