' Declares the server controls and page-level fields for one part of a web page class that handles
' a return form. The controls cover approval status and remarks, a serial-number popup with
' quantity, serial and expiration date entry, and item and dimension searches that each have a
' text box, a button and a grid. The fields hold the user's module access level, a user access
' helper and the names of two database tables.
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess
Imports QCore.SharedModule
Imports QCore.QDateTime
Imports BeldeTix.QData
Imports BeldeTix.SharedQData
Imports QCore
Imports VB = Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports System.Web.UI.HtmlControls
Imports System.Web.Script.Serialization
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing


Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets the page's event handlers attach to these controls through Handles clauses.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAutoCreate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtQtyPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSerialNoPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtExpirationDate As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' AjaxControlToolkit calendar extender, which shows a date-picker popup for a text box on the
    ''' page.
    ''' </summary>
    Protected WithEvents CalendarExtender4 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents btnManualAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblUoMSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' An UpdatePanel re-renders only its own content on an asynchronous postback, not the whole
    ''' page.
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

#Region "Variables"
    ''' <summary>
    ''' Holds the enum's default value until some code assigns it.
    ''' </summary>
    Private mModuleAccess As QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Keeps the table names in fields so code in the class can refer to one shared value.
    ''' </summary>
    Dim g_TableName As String = "returnh"
    Dim g_TableNameLine As String = "returnl"
#End Region

End Class
