' Holds the control declarations and per-instance state for an ASP.NET page class built on
' System.Web.UI.Page. Because the class is Partial, these fields merge with any other declarations
' of the same class at compile time. The controls, a DataTable, a module access value, a
' UserAccess object and two table-name strings are fields, so they last only for one page object.
Imports System.Security.Cryptography.X509Certificates
Imports QCore.QAccess
Imports VB = Microsoft.VisualBasic

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets Handles clauses in the class attach to these controls' events.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCustomerCode As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' UpdatePanel controls let their contents refresh through partial postbacks instead of a full
    ''' page reload.
    ''' </summary>
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtFindTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchWarranty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchWarranty As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelWarranty As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvWarranty As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents UpdatePanelCloseDocument As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCloseDocumentList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnCloseDocument As Global.System.Web.UI.WebControls.Button

    Private mDtTable As DataTable
    Private mModuleAccess As UserAccess.AccessType
    ''' <summary>
    ''' At class level, Dim is Private, so each new page object gets its own UserAccess instance.
    ''' </summary>
    Dim QUserAccess As New UserAccess
    ''' <summary>
    ''' Field initialisers run on every construction, before the body of New.
    ''' </summary>
    Private g_TableName As String = "salesquotationh"
    Private g_TableNameLine As String = "salesquotationl"

    ''' <summary>
    ''' A public parameterless constructor lets ASP.NET create the page; it adds no logic.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
