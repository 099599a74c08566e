' Code-behind for a page that keeps references to its server controls, a user-access object, a
' database helper and two table names as fields; the shown class adds no page logic beyond an
' empty constructor.
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports QCore
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports System.Web.Script.Serialization
Imports VBDBHelper
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The page framework assigns protected fields whose names match control IDs in the markup, and
    ''' WithEvents lets handlers attach through Handles clauses.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtVendorCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkSearchCustomer As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFindTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchTransNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCopyFrom As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCopyFrom As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    Protected WithEvents FileUploadAttatchement As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents UploadFileAttachment As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvlistFileAttachment As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hidIsEdited As Global.System.Web.UI.WebControls.HiddenField

    Private mDtTable As DataTable
    Private mModuleAccess As QAccess.UserAccess.AccessType
    ''' <summary>
    ''' Dim at class level makes these fields Private, and since a page object is created for each
    ''' request, both helpers are new for every request and not shared.
    ''' </summary>
    Dim QUserAccess As New QAccess.UserAccess
    Dim db As New VBDBHelper.VBDBHelper

    Dim g_TableName As String = "purchaseorderh"
    Dim g_TableNameLine As String = "purchaseorderl"

    ''' <summary>
    ''' The explicit parameterless constructor lets the runtime create the page, and every field
    ''' initializer above, including the helpers and table names, runs as part of it before its
    ''' empty body.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
