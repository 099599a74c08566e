' Server-side class for a web page whose declared controls cover a customer and transaction entry,
' a dimension search grid, approval remarks and status, an invoice schedule grid and a grid with
' an apply button. The class is Partial and inherits Page, so ASP.NET builds a fresh instance on
' every request, and none of these fields keeps its value between postbacks.
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports VB = Microsoft.VisualBasic
Imports QCore.QSettings
Imports QCore.QSystem
Imports QCore.QGlobalFunctions
Imports QCore.QReportFunctions
Imports QCore.QGeneral
Imports QCore.QList
Imports QCore.QString
Imports QCore.QDate
Imports QCore.QAccess
Imports QCore.QFunction
Imports System.Web.UI


Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets handler methods bind to these controls through Handles clauses, and each
    ''' field name must match a control ID in the markup for ASP.NET to assign it.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCustomerName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSearchDimension As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' An UpdatePanel re-renders only its own content on an asynchronous postback, so the rest of
    ''' the page is not reloaded.
    ''' </summary>
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDimensionList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvInvoiceSchedule As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents gridDP As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyDp As Global.System.Web.UI.WebControls.Button

    Dim mModuleAccess As UserAccess.AccessType
    ''' <summary>
    ''' A new UserAccess object is created along with each page instance, which means once per
    ''' request.
    ''' </summary>
    Dim QUserAccess As New UserAccess
    Dim g_TableName As String = "invoiceh"
    Dim g_TableNameLine As String = "invoicel"

    Public Sub New()
    End Sub

End Class
