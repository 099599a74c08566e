' Turns editing on or off for the page's header controls and its user-defined field controls in
' one call. The user-defined fields come from definition rows looked up by the page's table name.
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Script.Services
Imports System.Web

Imports BeldeTix.VB
Imports BeldeTix.PushTransactions
Imports BeldeTix.HanaStoredProcedure
Imports BeldeTix.SystemSettingController

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' The same mEnable value goes to every control listed here and to every matched user-defined
    ''' field control.
    ''' </summary>
    Public Sub EnableFields(mEnable As Boolean)

        Me.txtTransDate.Enabled = mEnable
        Me.txtDeliveryDate.Enabled = mEnable
        Me.txtDocumentDate.Enabled = mEnable
        Me.cboPaymentTerms.Enabled = mEnable
        Me.txtCustomerRefNo.Enabled = mEnable
        Me.txtDiscount.Enabled = mEnable
        Me.txtFreight.Enabled = mEnable
        Me.txtTax.Enabled = mEnable
        Me.cboDocType.Enabled = mEnable
        Me.cbosalesPerson.Enabled = mEnable
        Me.txtRemarks.Enabled = mEnable
        Me.cboWarehouse.Enabled = mEnable
        Me.cboShipTo.Enabled = mEnable
        Me.cboBillTo.Enabled = mEnable
        Me.cboDefVatInc.Enabled = mEnable
        Me.cboChildBP.Enabled = mEnable


        'CUSTOMER UDF
        Dim dt As New DataTable
        ' Each row describes one user-defined field. Its aliasID forms the control ID; for
        ' example, aliasID "Color" with type "V" gives cboU_Color.
        dt = CustomFields(Me.g_TableName)
        For Each dr In dt.Rows
            ' Rows with any other validationType are skipped. The control must already exist in
            ' pnlUDF under that ID, because TryCast yields Nothing otherwise and setting Enabled
            ' then throws.
            Select Case dr("validationType")
                Case "N"
                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtUDF.Enabled = mEnable
                Case "V"
                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboUDF.Enabled = mEnable
            End Select
        Next


    End Sub

End Class
