Imports QCore
Imports QCore.QTypes
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports VBDBHelper.Data
Imports System.Web
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Partial Public Class ReceiptFGForm
    Inherits System.Web.UI.Page

    '''<summary>
    '''lblStatus control.
    '''</summary>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtProductionOrder control.
    '''</summary>
    Protected WithEvents txtProductionOrder As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lnkSearch control.
    '''</summary>
    Protected WithEvents lnkSearch As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''txtTransNo control.
    '''</summary>
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtProductCode control.
    '''</summary>
    Protected WithEvents txtProductCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtProduct control.
    '''</summary>
    Protected WithEvents txtProduct As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtTransDate control.
    '''</summary>
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cboProductionType control.
    '''</summary>
    Protected WithEvents cboProductionType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''btnAddItem control.
    '''</summary>
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''gvList control.
    '''</summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''btnApplyChanges control.
    '''</summary>
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnEditList control.
    '''</summary>
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnAddNew control.
    '''</summary>
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnPost control.
    '''</summary>
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnCancel control.
    '''</summary>
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnPrint control.
    '''</summary>
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnBack control.
    '''</summary>
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtSearchProduct control.
    '''</summary>
    Protected WithEvents txtSearchProduct As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSearchProduct control.
    '''</summary>
    Protected WithEvents btnSearchProduct As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UpdatePanelProduct control.
    '''</summary>
    Protected WithEvents UpdatePanelProduct As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''gvProductList control.
    '''</summary>
    Protected WithEvents gvProductList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''txtItemCodePop control.
    '''</summary>
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtItemNamePop control.
    '''</summary>
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtItemQtyPop control.
    '''</summary>
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtString control.
    '''</summary>
    Protected WithEvents txtString As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtNumber control.
    '''</summary>
    Protected WithEvents txtNumber As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtOperation control.
    '''</summary>
    Protected WithEvents txtOperation As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnAutoCreate control.
    '''</summary>
    Protected WithEvents btnAutoCreate As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtQtyPop control.
    '''</summary>
    Protected WithEvents txtQtyPop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtSerialNoPop control.
    '''</summary>
    Protected WithEvents txtSerialNoPop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtExpirationDate control.
    '''</summary>
    Protected WithEvents txtExpirationDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CalendarExtender4 control.
    '''</summary>
    Protected WithEvents CalendarExtender4 As Global.AjaxControlToolkit.CalendarExtender

    '''<summary>
    '''btnAddSerialNoPop control.
    '''</summary>
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblSerialPopStat control.
    '''</summary>
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''UpdatePanel1 control.
    '''</summary>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''gvSerial control.
    '''</summary>
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''lblTotalSelected control.
    '''</summary>
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnSerialPopCancel control.
    '''</summary>
    Protected WithEvents btnSerialPopCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnSerialPopClose control.
    '''</summary>
    Protected WithEvents btnSerialPopClose As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtlID control.
    '''</summary>
    Protected WithEvents txtlID As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtEditItemCode control.
    '''</summary>
    Protected WithEvents txtEditItemCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtEditItemDescription control.
    '''</summary>
    Protected WithEvents txtEditItemDescription As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cboTransType control.
    '''</summary>
    Protected WithEvents cboTransType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txtEditIssued control.
    '''</summary>
    Protected WithEvents txtEditIssued As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSaveEdit control.
    '''</summary>
    Protected WithEvents btnSaveEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtSearchItem control.
    '''</summary>
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSearchItem control.
    '''</summary>
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UpdatePanelItem control.
    '''</summary>
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''gvItemList control.
    '''</summary>
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''btnSelect control.
    '''</summary>
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' ASP.NET builds this page through a class compiled from the .aspx markup that derives from
    ''' this one, so this public parameterless constructor has to stay. The control fields above are
    ''' still Nothing while it runs, because they are only assigned from the markup during page
    ''' initialization, after construction. Any setup that touches a control belongs in Init or
    ''' Load, not here. Because ReceiptFGForm is a partial class, no other part of it may declare
    ''' another parameterless New, or the build fails with a duplicate member.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
