Partial Public Class SalesReportMenu

    
    '''<summary>
    '''SalesReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SalesReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SalesReportperItemLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SalesReportperItemLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SalesReportperItemwithSerialLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SalesReportperItemwithSerialLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SalesReportperBranchLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SalesReportperBranchLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SalesReportperBranchWithAmountLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SalesReportperBranchWithAmountLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ExchangeReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExchangeReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ReturnReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReturnReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''DiscountReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DiscountReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ChequeForDepositReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ChequeForDepositReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''CheckTransactionReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CheckTransactionReportLink As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''GiftCertificateReportLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GiftCertificateReportLink As Global.System.Web.UI.WebControls.LinkButton
End Class
