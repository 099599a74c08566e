Option Strict On
Option Explicit On


Partial Public Class InventoryBalancePopForm

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''PanelInvoicePayment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PanelInvoicePayment As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblInvoicePayment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInvoicePayment As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''PanelTransferOut control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PanelTransferOut As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''tblInventoryBalanceReport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblInventoryBalanceReport As Global.System.Web.UI.WebControls.Table
End Class
