' Handles picking a customer from the search grid on a delivery form and finding source documents
' to copy from. Selecting a customer row fills the customer fields and derives a delivery date
' from the payment term. It then reloads the address lists, reselects the customer's stored
' ship-to and bill-to addresses and sets whether the copy buttons can be used. The two copy-from
' searches list the current customer's open item sales orders or paid A/R reserve invoices whose
' number contains the search text, and bind them to grids that client scripts then show. Every
' query is built as a string, with text values passed through SqlText, and run through a new
' BasePage against the database named in the session.
Imports System.Data.OleDb
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' GridView cell text is HTML-encoded, so names, codes and the currency are decoded before
        ' use.
        Dim mCustomerCode As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim mCustomerName As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim sPaymentTerms As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim mCurrency As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()
        txtCustomerCode.Text = mCustomerCode
        txtCustomerName.Text = System.Web.HttpUtility.HtmlDecode(mCustomerName)
        cboPaymentTerms.SelectedValue = sPaymentTerms
        cboCurrency.SelectedValue = mCurrency
        ' The exchange rate is reset to 1 in both branches, but it can only be edited for a
        ' currency other than PHP while the post button is visible.
        If mCurrency <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If
        ' The ship-to and bill-to lists are filled here, before the customer's stored addresses
        ' are selected in them below.
        PopulateDates(sPaymentTerms)
        PopulateShipToAddress(mCustomerCode)
        PopulateBillToAddress(mCustomerCode)
        RemoveUnSavedLine()
        PopulateChildBP()
        Dim xTable As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""
        sSQL = "select IFNULL(U_ShipToAddress, '') AS ShipToAddress, " & _
            "       IFNULL(U_BillToAddress, '') AS BillToAddress " & _
            "From customer " & _
            " where code = '" & SqlText(Trim(mCustomerCode)) & "' "
        xTable = bp.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first customer row is used. If the code matches no row, the current selections
        ' stay as they are.
        For Each xRow In xTable.Rows
            cboShipTo.SelectedValue = xRow.Item("ShipToAddress")
            cboBillTo.SelectedValue = xRow.Item("BillToAddress")
            Exit For
        Next
        ' Both copy buttons are enabled only when a customer code is present and the session flag
        ' Q_ForcedPickAndPack is exactly "N".
        If Trim(mCustomerCode) <> "" Then
            If Session("Q_ForcedPickAndPack") = "N" Then
                btnCopyFrom.Enabled = True
                btnCopyFromARReserve.Enabled = True
            Else
                btnCopyFrom.Enabled = False
                btnCopyFromARReserve.Enabled = False
            End If
        Else
            btnCopyFrom.Enabled = False

            btnCopyFromARReserve.Enabled = False
        End If
        ' Runs the client function that closes the customer search popup after the postback.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Fills any date box that does not hold a date with today's date, then moves the delivery date
    ''' by the payment term's StartMonths and then StartDays from the base date named by
    ''' DueDateBasedOn. If the term is not found, the basis is none of the three listed, or both
    ''' offsets are zero or less, the delivery date keeps its current value.
    ''' </summary>
    Sub PopulateDates(ByVal sPaymentTerms)
        Dim xTable As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""
        If IsDate(txtDeliveryDate.Text) = False Then txtDeliveryDate.Text = VB.Format(Now, "MM/dd/yyyy")
        If IsDate(txtTransDate.Text) = False Then txtTransDate.Text = VB.Format(Now, "MM/dd/yyyy")
        If IsDate(txtDocumentDate.Text) = False Then txtDocumentDate.Text = VB.Format(Now, "MM/dd/yyyy")

        sSQL = "select DueDateBasedOn, " & _
                "       StartMonths, " & _
                "       StartDays " & _
                "From paymentterms i " & _
                "where paymentTypeCode = '" & SqlText(Trim(sPaymentTerms)) & "' "
        xTable = bp.GetSQLQuery(sSQL, Session("dbName"))
        For Each xRow In xTable.Rows
            ' DueDateBasedOn is compared with the exact texts below. Any other text leaves the
            ' delivery date untouched.
            Select Case xRow.Item("DueDateBasedOn")
                Case "Document Date"
                    ' When both are positive, the day offset is added onto the month result.
                    ' Example: document date 01/15/2024 with StartMonths 1 and StartDays 30 gives
                    ' 03/16/2024.
                    If CDbl(xRow.Item("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = VB.Format(VB.DateAdd(DateInterval.Month, xRow.Item("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(xRow.Item("StartDays")) > 0 Then
                        txtDeliveryDate.Text = VB.Format(VB.DateAdd(DateInterval.Day, xRow.Item("StartDays"), If(CDbl(xRow.Item("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If
                Case "Posting Date"
                    ' Example: transaction date 02/10/2024 with StartMonths 0 and StartDays 15
                    ' skips the month step and gives 02/25/2024.
                    If CDbl(xRow.Item("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = VB.Format(VB.DateAdd(DateInterval.Month, xRow.Item("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(xRow.Item("StartDays")) > 0 Then
                        txtDeliveryDate.Text = VB.Format(VB.DateAdd(DateInterval.Day, xRow.Item("StartDays"), If(CDbl(xRow.Item("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If
                Case "System Date"
                    ' Now includes the time of day, but the MM/dd/yyyy format keeps only the date.
                    If CDbl(xRow.Item("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = VB.Format(VB.DateAdd(DateInterval.Month, xRow.Item("StartMonths"), Now), "MM/dd/yyyy")
                    End If
                    If CDbl(xRow.Item("StartDays")) > 0 Then
                        txtDeliveryDate.Text = VB.Format(VB.DateAdd(DateInterval.Day, xRow.Item("StartDays"), If(CDbl(xRow.Item("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                    End If
            End Select
            Exit For
        Next
    End Sub

    Protected Sub btnSearchTransNo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub
    ''' <summary>
    ''' Runs the same search as the transaction number search button, using whatever search text is
    ''' already entered.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Lists open sales orders of doc type Item for the customer in the code box, newest
    ''' transaction date first. The customer name from the form is returned as a constant column for
    ''' every row. Empty search text gives '%%', which matches every such order.
    ''' </summary>
    Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim xTable As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""
        sSQL = "select transNo, " & _
                "       ifnull(customerRefNo, '') as refno, " & _
                "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                "       '" & SqlText(txtCustomerName.Text) & "' as customerName " & _
                "From salesorderh " & _
                " where customerCode = '" & SqlText(txtCustomerCode.Text) & "' " & _
                "   and transNo like '%" & SqlText(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
                "   and `status` = 'Open' " & _
                "   and `docType` = 'Item' " & _
                "Order by salesorderh.transDate desc, transNo desc"
        xTable = bp.GetSQLQuery(sSQL, Session("dbName"))
        gvCopyFrom.DataSource = xTable
        gvCopyFrom.DataBind()
    End Sub
    ''' <summary>
    ''' Works like SearchOpenTrans, but lists paid invoices of type A/R Reserve Invoice for the
    ''' customer and binds them to the A/R copy grid.
    ''' </summary>
    Public Sub SearchOpenTransAR(ByVal mTransNo As String)
        Dim xTable As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""
        sSQL = "select transNo, " & _
                "       ifnull(customerRefNo, '') as refno, " & _
                "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                "       '" & SqlText(txtCustomerName.Text) & "' as customerName " & _
                "From invoiceh " & _
                " where customerCode = '" & SqlText(txtCustomerCode.Text) & "' " & _
                "   and `status` = 'Paid' " & _
                "   and `invType` = 'A/R Reserve Invoice'  " & _
                " and transNo like '%" & SqlText(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
                "Order by invoiceh.transDate desc, transNo desc"
        xTable = bp.GetSQLQuery(sSQL, Session("dbName"))
        gvCopyFromAR.DataSource = xTable
        gvCopyFromAR.DataBind()
    End Sub
    Protected Sub btnCopyFromARReserve_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCopyFromARReserve.Click
        SearchOpenTransAR(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFromAR();", True)
    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value stays inside a single-quoted MySQL string
    ''' literal. Example: O'Brien\ becomes O''Brien\\.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function
End Class
