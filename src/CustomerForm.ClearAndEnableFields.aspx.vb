' Resets, locks and unlocks the customer entry controls of the CustomerForm page, including the
' user-defined fields held in pnlUDF. ClearFields empties the fixed inputs and restores list
' defaults. EnableFields toggles whether the inputs accept entry and swaps which city control is
' shown. Both walk the rows returned by CustomFields(g_TableName) and find each user-defined
' control by an id built from its aliasID, so that table must match the controls in pnlUDF. The
' edit button calls ShowAddressLinks and then EnableFields, and afterwards locks the code field
' again.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared

Imports BeldeTix.QCore
Imports BeldeTix.QCore.QGlobal
Imports BeldeTix.QCommon
Imports Newtonsoft.Json

Partial Public Class CustomerForm
    Inherits System.Web.UI.Page

#Region "Functions"

    ''' <summary>
    ''' Returns the form to a blank state by changing values and captions only; enabled and visible
    ''' states are left to EnableFields.
    ''' </summary>
    Public Sub ClearFields()

        txtCode.Text = ""
        txtName.Text = ""
        txtLastName.Text = ""
        txtFirstName.Text = ""
        txtMiddleName.Text = ""
        txtAddress.Text = ""
        txtMobileNo.Text = ""
        txtEmail.Text = ""
        txtTinNo.Text = ""
        cboPaymentTerms.SelectedIndex = 0
        ' Currency is reset by value rather than by index, so the list needs an item whose value
        ' is PHP.
        cboCurrency.SelectedValue = "PHP"
        txtCreditLimit.Text = ""
        txtCommitment.Text = ""
        txtBalance.Text = ""
        txtDeliveries.Text = ""
        txtOrders.Text = ""
        txtOpportunities.Text = ""
        ' The price list resets to its second item (index 1), while the other lists reset to index
        ' 0, so this list needs at least two items.
        cboPriceList.SelectedIndex = 1
        txtConsolidatingBP.Text = ""
        cboTaxStatus.SelectedIndex = 0
        cboTaxGroupCode.SelectedIndex = 0
        chkSubjectToWithHoldingTax.Checked = False
        cboSalesPerson.SelectedIndex = 0
        cboTerritory.SelectedIndex = 0

        ' Each of the eight property boxes gets its generic caption back and is unchecked.
        chkBPGroup1.Text = "Business Partners Property 1"
        chkBPGroup1.Checked = False
        chkBPGroup2.Text = "Business Partners Property 2"
        chkBPGroup2.Checked = False
        chkBPGroup3.Text = "Business Partners Property 3"
        chkBPGroup3.Checked = False
        chkBPGroup4.Text = "Business Partners Property 4"
        chkBPGroup4.Checked = False
        chkBPGroup5.Text = "Business Partners Property 5"
        chkBPGroup5.Checked = False
        chkBPGroup6.Text = "Business Partners Property 6"
        chkBPGroup6.Checked = False
        chkBPGroup7.Text = "Business Partners Property 7"
        chkBPGroup7.Checked = False
        chkBPGroup8.Text = "Business Partners Property 8"
        chkBPGroup8.Checked = False

        txtDiscount1.Text = ""
        lblDiscount1.Text = ""
        txtDiscount2.Text = ""
        lblDiscount2.Text = ""
        txtDiscount3.Text = ""
        lblDiscount3.Text = ""
        txtDiscount4.Text = ""
        lblDiscount4.Text = ""

        txtTelNo.Text = ""
        txtTelNo2.Text = ""

        '/ UDF
        Dim dtCustomFields As New DataTable
        dtCustomFields = CustomFields(g_TableName)
        ' Each row describes one user-defined field. Type N maps to a TextBox with id txtU_ plus
        ' aliasID, type V maps to a DropDownList with the cboU_ prefix, and rows of any other type
        ' are skipped.
        For Each dr In dtCustomFields.Rows
            Select Case dr.Item("validationType")
                Case "N"
                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                    txtEntry.Text = ""
                Case "V"
                    Dim cboValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList)
                    ' Index 0 is the first entry, so each value list needs at least one item.
                    cboValue.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Shows or hides the contact, bill-to and ship-to links together.
    ''' </summary>
    Public Sub ShowAddressLinks(ByVal mVisible As Boolean)
        lnkCustomerContact.Visible = mVisible
        lnkBillTo.Visible = mVisible
        lnkShipTo.Visible = mVisible
        lnkCustomerContact.Visible = mVisible
    End Sub

    ''' <summary>
    ''' mEnable True unlocks the inputs for entry and False locks them, with the exceptions handled
    ''' below.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        ' With automatic code generation on, the code box stays locked even when mEnable is True,
        ' which overrides the line above.
        If IsAutoGenerateCode = True Then
            txtCode.Enabled = False
        End If
        btnGenerate.Enabled = mEnable
        cboCity.Enabled = mEnable
        cboZipcode.Enabled = mEnable
        txtbarangay.Enabled = mEnable
        txtSreet.Enabled = mEnable
        txtAreaCode.Enabled = mEnable
        txtbankcode.Enabled = mEnable
        txtbankname.Enabled = mEnable
        txtGLCash.Enabled = mEnable
        txtbranch.Enabled = mEnable
        txtName.Enabled = mEnable
        txtLastName.Enabled = mEnable
        txtFirstName.Enabled = mEnable
        txtMiddleName.Enabled = mEnable
        txtAddress.Enabled = mEnable
        txtMobileNo.Enabled = mEnable
        txtEmail.Enabled = mEnable
        txtTinNo.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        cboCurrency.Enabled = mEnable
        txtCreditLimit.Enabled = mEnable
        txtCommitment.Enabled = mEnable
        ' These four boxes are disabled whatever mEnable is, so they never take user input here.
        txtBalance.Enabled = False
        txtDeliveries.Enabled = False
        txtOrders.Enabled = False
        txtOpportunities.Enabled = False
        cboPriceList.Enabled = mEnable
        cboTaxStatus.Enabled = mEnable
        cboTaxGroupCode.Enabled = mEnable
        chkSubjectToWithHoldingTax.Enabled = mEnable
        cboSalesPerson.Enabled = mEnable
        cboTerritory.Enabled = mEnable
        cboBPGroup.Enabled = mEnable
        cboContactPerson.Enabled = mEnable
        cboShipTo.Enabled = mEnable
        cboBillTo.Enabled = mEnable

        txtTelNo.Enabled = mEnable
        txtTelNo2.Enabled = mEnable
        cboCType.Enabled = mEnable
        lnkSearchCustomer1.Visible = mEnable
        cboWTax.Enabled = mEnable

        chkBPGroup1.Enabled = mEnable
        chkBPGroup2.Enabled = mEnable
        chkBPGroup3.Enabled = mEnable
        chkBPGroup4.Enabled = mEnable
        chkBPGroup5.Enabled = mEnable
        chkBPGroup6.Enabled = mEnable
        chkBPGroup7.Enabled = mEnable
        chkBPGroup8.Enabled = mEnable
        cboMotherBP.Enabled = mEnable

        ' While locked, cboCity2 replaces cboCity and txtcity on screen, and while editable the
        ' reverse applies. Because cboCity2 takes mEnable, it is only visible when it is disabled.
        If mEnable = False Then
            cboCity.Visible = False
            cboCity2.Visible = True
            txtcity.Visible = False
            cboCity2.Enabled = mEnable
        Else
            cboCity.Visible = True
            cboCity2.Visible = False
            txtcity.Visible = True
            cboCity2.Enabled = mEnable
        End If

        '/ UDF
        Dim dtCustomFields As New DataTable
        dtCustomFields = CustomFields(g_TableName)
        ' Uses the same control lookup as ClearFields but toggles Enabled instead of clearing
        ' values.
        For Each dr In dtCustomFields.Rows
            Select Case dr.Item("validationType")
                Case "N"
                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                    txtEntry.Enabled = mEnable
                Case "V"
                    Dim cboValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList)
                    cboValue.Enabled = mEnable
            End Select
        Next
    End Sub

#End Region

#Region "Button Events"

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        ShowAddressLinks(True)
        EnableFields(True)
        ' These two lines must run after EnableFields(True), which would otherwise unlock the code
        ' box and generate button and let an existing customer's code change.
        txtCode.Enabled = False
        btnGenerate.Enabled = False

        ' Of the four action buttons, only Save stays visible while editing.
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

#End Region

End Class
