Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sets txtDeliveryDate from the customer's payment term. Any of the three date boxes that
    ''' doesn't parse is first set to today, so the CDate calls below get a valid date. Only the
    ''' first paymentterms row is read (Exit For). If no row matches, or DueDateBasedOn holds
    ''' another value, the delivery date keeps its current text.
    ''' </summary>
    Public Sub PopulateDates(ByVal sPaymentTerms)
        Dim oDT As New DataTable
        Dim oBase As New BasePage
        Dim mStr As String = ""

        If Not IsDate(txtDeliveryDate.Text) Then txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        If Not IsDate(txtTransDate.Text) Then txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        If Not IsDate(txtDocumentDate.Text) Then txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

        mStr = "select DueDateBasedOn, " & _
               "       StartMonths, " & _
               "       StartDays From paymentterms i where paymentTypeCode = '" & SqlText(Trim(sPaymentTerms)) & "' "
        oDT = oBase.GetSQLQuery(mStr, Session("dbName"))
        For Each r In oDT.Rows()
            ' The base date is the document date, the transaction date or today. StartMonths 2
            ' with StartDays 0 gives base plus two months. StartMonths 1 with StartDays 10 gives
            ' base plus one month and then ten days, because the days branch overwrites the
            ' months-only result. StartMonths 0 with StartDays 30 gives base plus 30 days.
            Select Case r("DueDateBasedOn")
                Case "Document Date"
                    If CDbl(r("StartMonths")) > 0 Then _
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, (CDbl(r("StartMonths"))), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")

                    ' Math.Max stops a negative StartMonths from moving the date backward when
                    ' days are added.
                    If CDbl(r("StartDays")) > 0 Then _
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, (CDbl(r("StartDays"))), DateAdd(DateInterval.Month, Math.Max(CDbl(r("StartMonths")), 0), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                Case "Posting Date"
                    If CDbl(r("StartMonths")) > 0 Then _
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, (CDbl(r("StartMonths"))), CDate(txtTransDate.Text)), "MM/dd/yyyy")

                    If CDbl(r("StartDays")) > 0 Then _
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, (CDbl(r("StartDays"))), DateAdd(DateInterval.Month, Math.Max(CDbl(r("StartMonths")), 0), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                Case "System Date"
                    If CDbl(r("StartMonths")) > 0 Then _
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, (CDbl(r("StartMonths"))), Now), "MM/dd/yyyy")

                    If CDbl(r("StartDays")) > 0 Then _
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, (CDbl(r("StartDays"))), DateAdd(DateInterval.Month, Math.Max(CDbl(r("StartMonths")), 0), Now)), "MM/dd/yyyy")
            End Select
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' The search button and the copy-from button run the same query with the same filter text,
    ''' then reopen the copy-from popup on the client.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Binds gvCopyFrom to the "Open" sales orders of the customer in txtCustomerCode whose transNo
    ''' contains mTransNo, newest first. Empty text matches every open order of that customer. The
    ''' customername column echoes the textbox and is not read from the table.
    ''' </summary>
    Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim oDT As New DataTable
        Dim oBase As New BasePage
        Dim mStr As String = ""


        mStr = "select transNo, " & _
               "       ifnull(customerRefNo, '') as refno, " & _
               "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
               "       '" & SqlText(txtCustomerName.Text) & "' as customername " & _
               "From salesorderh  where customercode = '" & SqlText(txtCustomerCode.Text) & "' " & _
               "   and `status` = 'Open' " & _
               "   and transNo like '%" & SqlText(Trim(mTransNo).Replace("\", "\\")) & "%' Order by salesorderh.transDate desc, transNo desc"

        oDT = oBase.GetSQLQuery(mStr, Session("dbName"))

        gvCopyFrom.DataSource = oDT
        gvCopyFrom.DataBind()

    End Sub

    ''' <summary>
    ''' Escapes a value for a single-quoted MySQL literal by doubling backslashes and single quotes.
    ''' </summary>
    Private Function SqlText(ByVal sValue As String) As String
        Return Replace(Replace(sValue, "\", "\\"), "'", "''")
    End Function

End Class
