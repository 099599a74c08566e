Imports processObject
Imports QCore
Imports VBDBHelper
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

    '''<summary>
    '''tdMain control.
    '''</summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''txtItemCodePop control.
    '''</summary>
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblUOMPop control.
    '''</summary>
    Protected WithEvents lblUOMPop As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtItemQtyPop control.
    '''</summary>
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtItemLineID control.
    '''</summary>
    Protected WithEvents txtItemLineID As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtItemNamePop control.
    '''</summary>
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtItemsPerUnitPop control.
    '''</summary>
    Protected WithEvents txtItemsPerUnitPop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblSerialPopStat control.
    '''</summary>
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''gvSerial control.
    '''</summary>
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''lblUoMSelected control.
    '''</summary>
    Protected WithEvents lblUoMSelected As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblTotalSelected control.
    '''</summary>
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnAddSerialNoPop control.
    '''</summary>
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnSearchItem control.
    '''</summary>
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UpdatePanelItem control.
    '''</summary>
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''btnSelect control.
    '''</summary>
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnSearchDimension control.
    '''</summary>
    Protected WithEvents btnSearchDimension As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UpdatePanelDimension control.
    '''</summary>
    Protected WithEvents UpdatePanelDimension As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''txtApprovalRemarks control.
    '''</summary>
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnForApproval control.
    '''</summary>
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Declared without an initializer. Nothing in this part of the class assigns it, so any code
    ''' that reads it has to run after whatever sets it for the request.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' A new instance is created with every page object. Web Forms builds a fresh page for each
    ''' request and postback, so nothing held in this object carries over between requests unless it
    ''' is saved somewhere else.
    ''' </summary>
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Class-level Dim makes this a private instance field, not a Const. It is reset to this value
    ''' on every request, but code in the class can still reassign it during a request.
    ''' </summary>
    Dim g_TableName As String = "apcreditmemoh"
    ''' <summary>
    ''' Same rules as the table name above. If one of these two table names is renamed, check the
    ''' other as well.
    ''' </summary>
    Dim g_TableNameLine As String = "apcreditmemol"

    ''' <summary>
    ''' Web Forms needs this public parameterless constructor to create the page. The field
    ''' initializers above run inside it, after the base Page constructor, so an empty body still
    ''' sets the table names and creates the access object.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
