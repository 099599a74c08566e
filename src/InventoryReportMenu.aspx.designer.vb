Option Strict On
Option Explicit On


Partial Public Class InventoryReportMenu

    '''<summary>
    '''DeliveyReceiptReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeliveyReceiptReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''InventoryBalanceReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents InventoryBalanceReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''InventoryBalanceReportperSerialLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents InventoryBalanceReportperSerialLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''InventoryBalanceReportperBranchLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents InventoryBalanceReportperBranchLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''InventoryBalanceReportperBranchWithAmountLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents InventoryBalanceReportperBranchWithAmountLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''InventoryDetailsLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents InventoryDetailsLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''InventoryCountedItemsLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents InventoryCountedItemsLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SearchItemLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchItemLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SearchItemBySerialLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchItemBySerialLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''DailyPullOutReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DailyPullOutReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''DailyExpectedTransferLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DailyExpectedTransferLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''AuditTrailPerSerialLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AuditTrailPerSerialLink As Global.System.Web.UI.WebControls.LinkButton
End Class
