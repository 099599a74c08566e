Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.MobileControls
Imports System.Drawing.Color
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Recalculates txtDeliveryDate from the payment term named by sPaymentTerms. The term row's
    ''' DueDateBasedOn picks the base date: the document date, the posting date (txtTransDate) or
    ''' the current system time. StartMonths is added first, then StartDays is added to that result.
    ''' For example, StartMonths 1 and StartDays 10 on a document date of the 15th gives the 25th of
    ''' the following month. If no term row matches, or both offsets are zero, or DueDateBasedOn
    ''' holds any other text, the delivery date keeps whatever value it already had.
    ''' </summary>
    Public Sub PopulateDates(ByVal sPaymentTerms)
        Dim sSQL As String = ""
        Dim myBasePage As New BasePage
        Dim rsTerms As New DataTable

        ' Blank or unparsable dates are replaced with today in MM/dd/yyyy first, so the CDate
        ' calls on these boxes below always get a parseable value.
        If IsDate(txtDeliveryDate.Text) = False Then txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        If IsDate(txtTransDate.Text) = False Then txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        If IsDate(txtDocumentDate.Text) = False Then txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")


        sSQL = "select DueDateBasedOn, " _
            & "       StartMonths, " _
            & "       StartDays From paymentterms i where paymentTypeCode = '" & Replace(Trim(sPaymentTerms), "'", "''") & "' "
        rsTerms = myBasePage.GetSQLQuery(sSQL, Session("dbName"))
        ' Exit For at the end of the loop means only the first returned term row is ever applied.
        For Each terms In rsTerms.Rows
            Select Case terms("DueDateBasedOn")
                Case Is = "Document Date"
                    If CDbl(terms("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, terms("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(terms("StartDays")) > 0 Then
                        ' When StartMonths is positive, the days are added to the month-shifted
                        ' date already written to txtDeliveryDate; otherwise they are added to the
                        ' base date directly.
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, terms("StartDays"), If(CDbl(terms("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If

                Case Is = "Posting Date"
                    If CDbl(terms("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, terms("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(terms("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, terms("StartDays"), If(CDbl(terms("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If

                Case Is = "System Date"
                    If CDbl(terms("StartMonths")) > 0 Then
                        ' System Date ignores the form's date boxes and counts from the server's
                        ' current time.
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, terms("StartMonths"), Now()), "MM/dd/yyyy")
                    End If
                    If CDbl(terms("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, terms("StartDays"), If(CDbl(terms("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now())), "MM/dd/yyyy")
                    End If
            End Select
            Exit For
        Next terms

    End Sub

    ''' <summary>
    ''' Re-runs the open-order search with the typed number, then re-registers ShowCopyFrom() so the
    ''' copy-from popup opens again after the postback.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        Call SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Does the same work as btnSearchTransNo_Click, so opening the popup also refreshes its grid
    ''' with the current filter.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        Call SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Binds gvCopyFrom to the Open sales orders of the customer in txtCustomerCode whose transNo
    ''' contains mTransNo, newest transDate first. An empty mTransNo gives the pattern '%%', which
    ''' lists every open order for that customer. The customer name is echoed back as a constant
    ''' column, so the grid can show it without a join.
    ''' </summary>
    Sub SearchOpenTrans(mTransNo As String)
        Dim sSQL As String = ""
        Dim myBasePage As New BasePage
        Dim rs As New DataTable

        sSQL = "select transNo,        ifnull(customerRefNo, '') as refno, " _
            & "       date_format(transdate,'%m/%d/%Y') as transdate, " _
            & "       '" & SqlText(txtCustomerName.Text) & "' as customername From salesorderh " _
            & " where customercode = '" & SqlText(txtCustomerCode.Text) & "' " _
            & "   and `status` = 'Open' " _
            & "   and transNo like '%" & SqlText(Trim(mTransNo).Replace("\", "\\")) & "%' Order by salesorderh.transDate desc, transNo desc"

        rs = myBasePage.GetSQLQuery(sSQL, Session("dbName"))
        gvCopyFrom.DataSource = rs
        gvCopyFrom.DataBind()
    End Sub

    ''' <summary>
    ''' Copies the chosen sales order into this form. Its open lines become draft invoicel rows with
    ''' an empty transno and lnstatus, tagged with the session's brcode and usercd. The child-grid
    ''' query for a new transaction reads exactly those rows. The order header is then copied into
    ''' the form fields, the session is saved and the page reloads.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim sSQL As String = ""
        Dim myBasePage As New BasePage
        Dim rsHead As New DataTable
        Dim rsDetl As New DataTable
        Dim sTransNo As String = ""

        ' The order number is read from the first cell's text, so it depends on transNo being the
        ' first column of gvCopyFrom.
        sTransNo = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are copied, in the order they were added. Tax and
        ' line totals are prorated to the open quantity; for example, qty 10, openqty 4 and
        ' lineTotalLocal 1000 yield 400.
        sSQL = "select p.itemcd, " _
            & "       p.itemcd, " _
            & "       p.itemnm, " _
            & "       p.openqty, " _
            & "       p.uomCode, " _
            & "       p.unitprice, " _
            & "       p.currencyCode, " _
            & "       p.exchangeRate, " _
            & "       p.qty, " _
            & "       p.solID, " _
            & "       p.lnstatus, " _
            & "       p.wrhse, " _
            & "       p.UoMCode, " _
            & "       p.discount, " _
            & "       p.discountamount, " _
            & "       p.WarrntTmpl, " _
            & "       p.inventoryUOM, " _
            & "       p.ItemsPerUnit, " _
            & "       p.taxCode, " _
            & "       p.taxAmount * p.openqty / p.qty as taxAmount, " _
            & "       p.lineTotalLocal * p.openqty / p.qty as lineTotalLocal, " _
            & "       p.lineCurrency, " _
            & "       p.lineTotalForeign * p.openqty / p.qty as lineTotalForeign, " _
            & "       ifnull(i.isSalesBom,0) as isSalesBom, " _
            & "       ifnull(p.bomID,0) as bomID, " _
            & "       ifnull(p.bomClass,'') as bomClass, " _
            & "       ifnull(p.vatinc,'N') as vatinc, " _
            & "       ifnull(ocrCode,'') as ocrCode, " _
            & "       ifnull(ocrCode2,'') as ocrCode2, " _
            & "       ifnull(ocrCode3,'') as ocrCode3, " _
            & "       ifnull(ocrCode4,'') as ocrCode4, " _
            & "       ifnull(ocrCode5,'') as ocrCode5 From salesOrderl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & SqlText(sTransNo) & "' and p.openqty > 0 Order by p.dtAdded "
        rsDetl = myBasePage.GetSQLQuery(sSQL, Session("dbName"))
        For Each Dtl In rsDetl.Rows

            ' Each copied line takes openqty as its qty and records the source with basedFrom
            ' 'SO', basedTransNo and basedLineID (the source solID). serno is filled with the item
            ' code.
            sSQL = "Insert Into invoicel ( transno, " _
            & " brcode, " _
            & " usercd, " _
            & " serno, " _
            & " itemcd, " _
            & " itemnm, " _
            & " unitprice, " _
            & " currencyCode, " _
            & " exchangeRate, " _
            & " qty, " _
            & " lnstatus, " _
            & " wrhse, " _
            & " UoMCode, " _
            & " discount, " _
            & " discountamount, " _
            & " WarrntTmpl, " _
            & " inventoryUOM, " _
            & " ItemsPerUnit, " _
            & " taxCode, " _
            & " taxAmount, " _
            & " lineTotalLocal, " _
            & " lineCurrency, " _
            & " lineTotalForeign, " _
            & " basedFrom, " _
            & " basedTransNo, " _
            & " basedLineID, " _
            & " bomID, " _
            & " bomClass, " _
            & " vatinc, " _
            & " ocrCode, " _
            & " ocrCode2, " _
            & " ocrCode3, " _
            & " ocrCode4, " _
            & " ocrCode5 " _
            & " ) Values (  '', " _
            & " '" & SqlText(Session("brcode")) & "', " _
            & " '" & SqlText(Session("usercd")) & "', " _
            & " '" & Replace(Trim(Dtl("itemcd")), "'", "''") & "', " _
            & " '" & Replace(Trim(Dtl("itemcd")), "'", "''") & "', " _
            & " '" & Replace(Trim(Dtl("itemnm")), "'", "''") & "', " _
            & " '" & CDbl(Dtl("unitprice")) & "', " _
            & " '" & SqlText(Dtl("currencyCode")) & "', " _
            & " '" & CDbl(Dtl("exchangeRate")) & "', " _
            & " '" & CDbl(Dtl("openqty")) & "', " _
            & " '', " _
            & " '" & SqlText(Dtl("wrhse")) & "', " _
            & " '" & SqlText(Dtl("UoMCode")) & "', " _
            & " '" & SqlText(Dtl("discount")) & "', " _
            & " '" & SqlText(Dtl("discountamount")) & "', " _
            & " '" & SqlText(Dtl("WarrntTmpl")) & "', " _
            & " '" & SqlText(Dtl("inventoryUOM")) & "', " _
            & " '" & SqlText(Dtl("ItemsPerUnit")) & "', " _
            & " '" & SqlText(Dtl("taxCode")) & "', " _
            & " '" & SqlText(Dtl("taxAmount")) & "', " _
            & " '" & SqlText(Dtl("lineTotalLocal")) & "', " _
            & " '" & SqlText(Dtl("lineCurrency")) & "', " _
            & " '" & SqlText(Dtl("lineTotalForeign")) & "', " _
            & " 'SO', " _
            & " '" & SqlText(sTransNo) & "', " _
            & " '" & SqlText(Dtl("solID")) & "', " _
            & " '" & SqlText(Dtl("bomID")) & "', " _
            & " '" & SqlText(Dtl("bomClass")) & "', " _
            & " '" & SqlText(Dtl("vatinc")) & "', " _
            & " '" & SqlText(Dtl("ocrCode")) & "', " _
            & " '" & SqlText(Dtl("ocrCode2")) & "', " _
            & " '" & SqlText(Dtl("ocrCode3")) & "', " _
            & " '" & SqlText(Dtl("ocrCode4")) & "', " _
            & " '" & SqlText(Dtl("ocrCode5")) & "' " _
            & " ) "
            ' Each line is written with its own RunSQL call as the loop goes.
            myBasePage.RunSQL(sSQL, Session("dbName"))

        Next

        ' The header is read after the lines are inserted; only the columns loaded into the form
        ' below are used from it.
        sSQL = "select    transno, " _
            & "   brcode, " _
            & "   status, " _
            & "   transDate, " _
            & "   remarks, " _
            & "   deliveryDate, " _
            & "   docType, " _
            & "   documentDate, " _
            & "   customercode, " _
            & "   ifnull(v.customername,'') as customername, " _
            & "   ifnull(p.exchangeRate,'0') as exchangeRate, " _
            & "   ifnull(p.currencyCode,'') as currencyCode, " _
            & "   p.paymentTerms, " _
            & "   customerRefNo, " _
            & "   totalBeforeDiscount, " _
            & "   discount, " _
            & "   freight, " _
            & "   tax, " _
            & "   salesPerson, " _
            & "   totalPaymentDue,    totalPaymentDue as amountBalance From salesorderh p Left Join customer V on p.customercode = V.code Where p.transno='" & SqlText(Trim(sTransNo)) & "'"
        rsHead = myBasePage.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first header row is applied. Remarks are overwritten with a "Based From" note,
        ' and txtTransDate is left unchanged.
        For Each Dtl In rsHead.Rows
            txtRemarks.Text = "Based From: " & sTransNo
            txtDeliveryDate.Text = Format(CDate(Dtl("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(Dtl("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = Dtl("customercode")
            txtCustomerName.Text = Dtl("customername")
            txtCustomerRefNo.Text = Dtl("customerRefNo").ToString()
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(Dtl("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(Dtl("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(Dtl("freight")), 2)
            ' Tax is copied as stored, while the other amounts are formatted to two decimals.
            txtTax.Text = Dtl("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(Dtl("totalPaymentDue")), 2)
            cboPaymentTerms.SelectedValue = Dtl("paymentTerms")
            cboCurrency.SelectedValue = Dtl("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(Dtl("exchangeRate")))
            cboDocType.SelectedValue = Dtl("docType")
            Exit For
        Next

        ' Session state is saved before redirecting because the redirect makes a fresh request of
        ' the same URL, and the control values set above would not carry over on their own.
        Call SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Converts any value to text for a quoted MySQL literal. Nothing and DBNull become an empty
    ''' string; anything else is converted with CStr and escaped by MySqlHelper.EscapeString, which
    ''' backslash-escapes quotes and backslashes.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

End Class
