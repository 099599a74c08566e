' Switches the down payment invoice header fields between editable and read-only together, and
' shows or hides the down payment apply button with them.
Imports QCore
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VBDBHelper
Imports Newtonsoft.Json

Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtRemarks.Enabled = mEnable

        txtDownPaymentPercent.Enabled = mEnable
        ' The button is hidden rather than disabled, so when mEnable is False ASP.NET does not
        ' render it at all.
        btnApplyDP.Visible = mEnable
    End Sub

End Class
