Option Strict On
Option Explicit On


Partial Public Class ReturnForm
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCMNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboPayType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtSerialNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtCancelAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCashOut As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTotalRefund As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReason As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents mpeMessagePopup As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents lblMessagePopupHeading As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMessagePopupText As Global.System.Web.UI.WebControls.Label
End Class
