' Copies the open lines of one or more chosen sales quotations into sales order lines and fills
' the order header controls from each quotation's header. btnChoose_Click reads a hidden-field
' string of "@"-separated records, each split on "|" into quotation number, item code, quantity
' and quotation line ID. It calls SaveMultipleSQ once per record, then calls SaveSession and
' redirects to the same URL. txtDiscountPercentage_TextChanged turns a percentage into a discount
' amount and then calls ComputeTotalPaymentDue.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.UI.Page
Imports Newtonsoft.Json
Imports System.Web.Services
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports System.Web.UI

Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Inserts the matching open quotation lines into salesorderl and then loads that quotation's
    ''' header into the form. It runs once per selected record, so the header controls end up
    ''' holding values from the last record processed, while the remarks text accumulates across
    ''' calls.
    ''' </summary>
    Sub SaveMultipleSQ(ByVal transno As String, ByVal itemcode As String, ByVal qty As String, ByVal sqlID As String)
        Dim sql As String = ""
        Dim db As New BasePage
        Dim dtPosted As New DataTable
        Dim dt As New DataTable

        ' Only lines of this quotation with this sqlID and a positive open quantity are read,
        ' ordered by dtAdded so the inserts keep the quotation's line order. Both filter values
        ' are escaped the same way EscapeSqlText does it: backslashes doubled, then single quotes
        ' doubled.
        sql = "select p.itemcd, " _
            & "       p.itemcd, " _
            & "       i.itmnme as itemnm, " _
            & "       p.openqty, " _
            & "       p.uomCode, " _
            & "       p.unitprice, " _
            & "       p.currencyCode, " _
            & "       p.exchangeRate, " _
            & "       p.qty, " _
            & "       p.sqlID, " _
            & "       p.lnstatus, " _
            & "       p.wrhse, " _
            & "       p.UoMCode, " _
            & "       p.discount, " _
            & "       p.discountamount, " _
            & "       p.WarrntTmpl, " _
            & "       p.inventoryUOM, " _
            & "       p.ItemsPerUnit, " _
            & "       p.taxCode, " _
            & "       p.taxAmount, " _
            & "       p.lineTotalLocal, " _
            & "       p.lineCurrency, " _
            & "       p.lineTotalForeign, " _
            & "       ifnull(i.isSalesBom,0) as isSalesBom, " _
            & "       ifnull(p.bomID,0) as bomID, " _
            & "       ifnull(p.bomClass,'') as bomClass, " _
            & "       ifnull(p.vatinc,'N') as vatinc, " _
            & "       ifnull(ocrCode,'') as ocrCode, " _
            & "       ifnull(ocrCode2,'') as ocrCode2, " _
            & "       ifnull(ocrCode3,'') as ocrCode3, " _
            & "       ifnull(ocrCode4,'') as ocrCode4, " _
            & "       ifnull(ocrCode5,'') as ocrCode5 " _
            & "From salesquotationl p " _
            & "Left Join Item I on p.itemcd = I.itmcode " _
            & "where p.transno='" & Replace(Replace(transno, "\", "\\"), "'", "''") & "' " _
            & "AND sqlID = '" & Replace(Replace(sqlID, "\", "\\"), "'", "''") & "' " _
            & "and p.openqty > 0 " _
            & "Order by p.dtAdded "

        dt = db.GetSQLQuery(sql, Session("dbName"))

        ' If no line matches, for example because it has no open quantity left, nothing is
        ' inserted, but the header is still loaded below.
        For Each r In dt.Rows

            ' transno and lnstatus are written as empty strings, and serno and itemcd both take
            ' the item code. basedFrom 'SQ', basedTransNo and basedLineID link the row back to its
            ' quotation line. qty copies the quotation's full quantity and openQty its remaining
            ' one: a quote line with qty 10 and openqty 4 gives an order line with qty 10 and
            ' openQty 4. The four CDbl columns raise InvalidCastException on a null value.
            sql = "Insert Into salesorderl ( transno, " _
                & " brcode, " _
                & " usercd, " _
                & " serno, " _
                & " itemcd, " _
                & " itemnm, " _
                & " unitprice, " _
                & " currencyCode, " _
                & " exchangeRate, " _
                & " qty, " _
                & " openQty, " _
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
                & " ocrCode5  ) " _
                & " Values ( " _
                & " '', " _
                & " '" & EscapeSqlText(Session("brcode")) & "', " _
                & " '" & EscapeSqlText(Session("usercd")) & "', " _
                & " '" & EscapeSqlText(Trim(r("itemcd"))) & "', " _
                & " '" & EscapeSqlText(Trim(r("itemcd"))) & "', " _
                & " '" & EscapeSqlText(Trim("" & r("itemnm"))) & "', " _
                & " '" & CDbl(r("unitprice")) & "', " _
                & " '" & EscapeSqlText(r("currencyCode")) & "', " _
                & " '" & CDbl(r("exchangeRate")) & "', " _
                & " '" & CDbl(r("qty")) & "', " _
                & " '" & CDbl(r("openqty")) & "', " _
                & " '', " _
                & " '" & EscapeSqlText(r("wrhse")) & "', " _
                & " '" & EscapeSqlText(r("UoMCode")) & "', " _
                & " '" & EscapeSqlText(r("discount")) & "', " _
                & " '" & EscapeSqlText(r("discountamount")) & "', " _
                & " '" & EscapeSqlText(r("WarrntTmpl")) & "', " _
                & " '" & EscapeSqlText(r("inventoryUOM")) & "', " _
                & " '" & EscapeSqlText(r("ItemsPerUnit")) & "', " _
                & " '" & EscapeSqlText(r("taxCode")) & "', " _
                & " '" & EscapeSqlText(r("taxAmount")) & "', " _
                & " '" & EscapeSqlText(r("lineTotalLocal")) & "', " _
                & " '" & EscapeSqlText(r("lineCurrency")) & "', " _
                & " '" & EscapeSqlText(r("lineTotalForeign")) & "', " _
                & " 'SQ', " _
                & " '" & Replace(Replace(transno, "\", "\\"), "'", "''") & "', " _
                & " '" & EscapeSqlText(r("sqlID")) & "', " _
                & " '" & EscapeSqlText(r("bomID")) & "', " _
                & " '" & EscapeSqlText(r("bomClass")) & "', " _
                & " '" & EscapeSqlText(r("vatinc")) & "', " _
                & " '" & EscapeSqlText(r("ocrCode")) & "', " _
                & " '" & EscapeSqlText(r("ocrCode2")) & "', " _
                & " '" & EscapeSqlText(r("ocrCode3")) & "', " _
                & " '" & EscapeSqlText(r("ocrCode4")) & "', " _
                & " '" & EscapeSqlText(r("ocrCode5")) & "' " _
                & " ) "
            db.RunSQL(sql, Session("dbName"))

        Next

        ' Unlike the line query, this one trims transno before escaping it.
        sql = "select  " _
            & "  transno, " _
            & "  brcode, " _
            & "  status, " _
            & "  transDate, " _
            & "  remarks, " _
            & "  deliveryDate, " _
            & "  docType, " _
            & "  documentDate, " _
            & "  customercode, " _
            & "  ifnull(v.customername,'') as customername, " _
            & "  ifnull(p.exchangeRate,'0') as exchangeRate, " _
            & "  ifnull(p.currencyCode,'') as currencyCode, " _
            & "  p.paymentTerms, " _
            & "  customerRefNo, " _
            & "  totalBeforeDiscount, " _
            & "  discount, " _
            & "  freight, " _
            & "  tax, " _
            & "  salesPerson, " _
            & "  totalPaymentDue, " _
            & "  totalPaymentDue as amountBalance, " _
            & "  shipToAddress, " _
            & "  billToAddress, " _
            & "  childBP " _
            & "From salesquotationh p " _
            & "Left Join customer V on p.customercode = V.code " _
            & "Where p.transno='" & Replace(Replace(Trim(transno), "\", "\\"), "'", "''") & "'"

        dtPosted = db.GetSQLQuery(sql, Session("dbName"))

        ' Only the first header row is used, because of the Exit For below.
        For Each r In dtPosted.Rows

            If Not txtRemarks.Text = "" Then
                ' InStr returns the match position, and a nonzero position counts as True.
                ' Repeated records from the same quotation therefore add its number to the remarks
                ' only once. Quotations "Q1" then "Q2" give "Based From: Q1 <remarks1> AND Based
                ' From: Q2 <remarks2>".
                If InStr(txtRemarks.Text, transno) Then
                Else
                    txtRemarks.Text = txtRemarks.Text + " AND Based From: " & transno & " " & r("remarks")
                End If
            Else
                txtRemarks.Text = "Based From: " & transno & " " & r("remarks")
            End If

            ' Each call overwrites these controls, so with several quotations the customer, totals
            ' and list selections come from the last one.
            txtCustomerCode.Text = r("customercode")
            txtCustomerName.Text = r("customername")
            txtCustomerRefNo.Text = r("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            cbosalesPerson.SelectedValue = r("salesperson")
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboCurrency.SelectedValue = r("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(r("exchangeRate")))
            cboDocType.SelectedValue = r("docType")
            cboShipTo.SelectedValue = r("shipToAddress")
            cboBillTo.SelectedValue = r("billToAddress")
            cboChildBP.SelectedValue = r("childBP")

            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Convert.ToString yields an empty string for Nothing and DBNull, so null columns are inserted
    ''' as ''. Backslashes are doubled and then single quotes are doubled: O'Brien\x becomes
    ''' O''Brien\\x.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As Object) As String
        Return Replace(Replace(Convert.ToString(value), "\", "\\"), "'", "''")
    End Function

    Private Sub btnChoose_Click(sender As Object, e As EventArgs) Handles btnChoose.Click
        ' TrimEnd drops trailing "@" so Split returns no empty last record. "Q1|A|2|5@Q2|B|1|7@"
        ' gives two records, and an empty hidden value gives one empty string. Each non-empty
        ' record needs at least four "|" fields, or indexing d(3) raises IndexOutOfRangeException.
        Dim arr() As String = hdnSelected.Value.TrimEnd("@").Split("@")
        Dim d() As String
        Dim i As Integer

        For i = 0 To arr.Length - 1
            d = arr(i).Split("|")
            ' Records whose quotation number is empty are skipped; this covers the empty hidden
            ' value.
            If Not d(0).ToString = "" Then

                SaveMultipleSQ(d(0).ToString, d(1).ToString, d(2).ToString, d(3).ToString)

            End If
        Next

        SaveSession()

        ' Redirecting to the page's own absolute URL makes the browser issue a fresh GET after the
        ' inserts. The default Response.Redirect also ends the current response here.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Computes the discount as total before discount / 100 × percentage, so 1250 and 10 give 125.
    ''' Both texts must parse as numbers, or CDbl raises InvalidCastException.
    ''' </summary>
    Protected Sub txtDiscountPercentage_TextChanged(sender As Object, e As EventArgs)
        Dim amount As Double = 0
        amount = CDbl(txtTotalBeforeDiscount.Text) / 100 * CDbl(txtDiscountPercentage.Text)
        ' The amount is stored unformatted, unlike the FormatNumber(..., 2) used when the header
        ' is loaded. ComputeTotalPaymentDue is called only after this, so it reads the new
        ' discount.
        txtDiscount.Text = amount.ToString
        ComputeTotalPaymentDue()
    End Sub
End Class
