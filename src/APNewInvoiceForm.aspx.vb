' Declares the server-control fields of a Web Forms page class, plus one field holding a QCore
' access type. Each control field is Protected and WithEvents. That lets the page class ASP.NET
' builds from the markup assign the control with the matching ID into the field, and lets any
' Handles clause in this partial class attach to that control's events. No method is declared
' here, so each field keeps its default value until the page's control tree is built or other code
' assigns it.
Imports VBDBHelper.DBHelper.ConnectionString
Imports System.Data.SqlClient
Imports QCore
Imports QCore.QAccess
Imports VBDBHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Security
Imports System.Data.Sql

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A field stays Nothing when the markup has no control with the same ID, so renaming a control
    ''' in only one place breaks that link without any error in this declaration.
    ''' </summary>
    Protected WithEvents btnChoose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Holding UpdatePanel references lets code call Update on one panel so that only that panel's
    ''' contents are refreshed during a partial postback.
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
    Protected WithEvents gvInvoiceSchedule As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents gridDP As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyDp As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' These are HtmlControls rather than WebControls, so code uses their HTML attribute collection
    ''' and, for the HtmlButton fields, the ServerClick event instead of Click.
    ''' </summary>
    Protected WithEvents divWTMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblWTMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridWT As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnWTAddWTax As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnApplyWTAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnWTClose As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents txtSearchWTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchWTax As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelWTax As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvWTaxList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelectWTax As Global.System.Web.UI.WebControls.Button
    Protected WithEvents FileUploadAttatchement As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents UploadFileAttachment As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel2 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvlistFileAttachment As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Dim at class level makes this field Private, so only code inside this partial class can read
    ''' or set it.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType

End Class
