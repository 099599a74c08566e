' Loads purchase quotation lines into the grid and fills the document's total boxes from the same
' lines. PopulateItems builds and runs two queries: one feeds gvList, the other feeds the totals,
' and both use the same row filters. When the session's transNo is empty, the queries read the
' current branch and user's draft lines; otherwise they read the lines of that transaction. After
' summing quantity times price and tax, PopulateItems calls ComputeTotalPaymentDue. That method
' normalizes the amount boxes to two decimals and derives the payment due from them.
Imports System.Data
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs the grid query and the totals query, sets the controls that depend on whether the
    ''' document is a draft, and leaves raw sums in the total boxes for ComputeTotalPaymentDue to
    ''' format.
    ''' </summary>
    Sub PopulateItems()
        Dim dt As DataTable = New DataTable
        Dim xSQL As String = ""
        Dim dbUtil As New BasePage
        ' Holds extra select columns for the custom line fields. Each piece ends in a comma, so it
        ' is always spliced in before another fixed column.
        Dim fields As String = ""

        Dim dtCustomField As DataTable = New DataTable
        dtCustomField = CustomFields(g_TableNameLine)

        ' Both branches append the same text. For example, aliases A and B give "ifnull(U_A,'') as
        ' U_A,ifnull(U_B,'') as U_B,". With no custom fields, nothing is added.
        For Each rCF In dtCustomField.Rows
            If Trim(fields) = "" Then
                fields = "ifnull(U_" & rCF("aliasID") & ",'') as U_" & rCF("aliasID") & ","
            Else
                fields = fields & "ifnull(U_" & rCF("aliasID") & ",'') as U_" & rCF("aliasID") & ","
            End If
        Next

        ' An empty transNo selects draft lines: no transaction number, empty lnstatus, and the
        ' session's branch and user. Here open quantity is simply the quantity.
        If Session("transNo") = "" Then

            ' The bomID clause keeps lines with no BOM, or BOM lines whose bomClass is FG. AND
            ' binds tighter than OR, so a line with bomID 5 and class FG shows, while bomID 5 with
            ' any other class is hidden.
            xSQL = "select p.serNo," &
                               "        p.itemcd," &
                               "        p.itemnm," &
                               "        p.qty," &
                               "        p.qty as openqty," &
                               "        ifnull(p.UoMCode,'') as UoMCode," &
                               "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," &
                               "        format(ifnull(p.unitPrice,0),6) as uprice," &
                               "        ifnull(p.bomID,'0') as bomID," &
                               "        ifnull(p.bomClass,'') as bomClass," &
                               "        p.discount," &
                               "        p.inventoryUoM," &
                               "        p.ItemsPerUnit," &
                               " " & fields & _
               "       p.taxCode," &
               "        p.taxAmount," &
               "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
               " else p.lineTotalForeign end),0)),6) as lineTotal," &
               "        p.lineCurrency," &
               "        p.currencyCode," &
               "        p.wrhse," &
               "        p.lineID," &
               "        ifnull(ocrCode,'') as ocrCode," &
               "        ifnull(ocrCode2, '') as ocrCode2," &
               "        ifnull(ocrCode3,'') as ocrCode3," &
               "        ifnull(ocrCode4,'') as ocrCode4," &
               "        ifnull(ocrCode5,'') as ocrCode5 " &
               "From PurchaseQuotationl p Left Join Item I on p.itemcd = I.itmcode where p.transno=''" &
               "        and p.lnstatus=''" &
               "        and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" &
               "       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " &
               "       and ( " &
               "                (ifnull(p.bomID,'0') = 0) " &
               "                or " &
               "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
               "           ) " &
               "Order by p.dtAdded desc "

        Else

            ' A saved transaction is matched on transno alone, with no branch, user or status
            ' filter. Open quantity comes from the stored column and defaults to 0.
            xSQL = "select p.serNo," &
               "        p.itemcd," &
               "        p.itemnm," &
               "        p.qty," &
               "        ifnull(p.openQty,0) as openQty," &
               "        ifnull(p.UoMCode,'') as UoMCode," &
               "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," &
               "        format(ifnull(p.unitPrice,0),6) as uprice," &
               "        ifnull(p.bomID,'0') as bomID," &
               "        ifnull(p.bomClass,'') as bomClass," &
               "        p.discount," &
               "        p.inventoryUoM," &
               "        p.ItemsPerUnit," &
               "        p.taxCode, " & fields &
               "       p.taxAmount," &
               "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
               " else p.lineTotalForeign end),0)),6) as lineTotal," &
               "        p.lineCurrency," &
               "        p.currencyCode," &
               "        p.wrhse," &
               "        p.lineID," &
               "        ifnull(ocrCode,'') as ocrCode," &
               "        ifnull(ocrCode2, '') as ocrCode2," &
               "        ifnull(ocrCode3,'') as ocrCode3," &
               "        ifnull(ocrCode4,'') as ocrCode4," &
               "        ifnull(ocrCode5,'') as ocrCode5 " &
               "From PurchaseQuotationl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' " &
            "       and ( " &
            "                (ifnull(p.bomID,'0') = 0) " &
            "                or " &
            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
            "           ) " &
               "Order by p.dtAdded desc "
        End If

        ' The session's dbName chooses the database the query runs against.
        dt = dbUtil.GetSQLQuery(xSQL, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()


        ' The rows are ordered newest first by dtAdded, so the warehouse combo takes the warehouse
        ' of the most recently added line.
        If dt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dt.Rows(0)("wrhse").ToString()
        End If


        ' Column 13 and the add-item link are shown only for drafts. The index depends on the
        ' column order declared for gvList.
        If Session("transNo") = "" Then
            gvList.Columns(13).Visible = True
            AddItemLink.Visible = True
        Else
            gvList.Columns(13).Visible = False
            AddItemLink.Visible = False
        End If


        ' The totals query uses the same filters as the grid query, so the totals cover the same
        ' lines. Its column list is shorter and omits the ocrCode columns.
        Dim dtg As DataTable = New DataTable
        If Session("transNo") = "" Then

            xSQL = "select p.serNo," &
               "        p.itemcd," &
               "        p.itemnm," &
               "        p.qty," &
               "        p.qty as openQty," &
               "        ifnull(p.UoMCode,'') as UoMCode," &
               "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," &
               "        format(ifnull(p.unitPrice,0),6) as uprice," &
               "        ifnull(p.bomID,'0') as bomID," &
               "        ifnull(p.bomClass,'') as bomClass," &
               "        /*ifnull(p.vatinc,'N') as vatinc, */" &
               "        p.discount," &
               "        p.inventoryUoM," &
               "        p.ItemsPerUnit, " & fields &
               "       p.taxCode," &
               "        p.taxAmount," &
               "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
               " else p.lineTotalForeign end),0)),6) as lineTotal," &
               "        p.lineCurrency," &
               "        p.currencyCode," &
               "        p.wrhse " &
               "From PurchaseQuotationl p Left Join Item I on p.itemcd = I.itmcode where p.transno=''" &
                "        and p.lnstatus=''" &
               "        and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" &
               "       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " &
            "       and ( " &
            "                (ifnull(p.bomID,'0') = 0) " &
            "                or " &
            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
            "           ) " &
            "Order by p.dtAdded desc "

        Else
            xSQL = "select p.serNo," &
               "        p.itemcd," &
               "        p.itemnm," &
               "        p.qty," &
               "        ifnull(p.openQty,0) as openQty," &
               "        ifnull(p.UoMCode,'') as UoMCode," &
               "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," &
               "        format(ifnull(p.unitPrice,0),6) as uprice," &
               "        ifnull(p.bomID,'0') as bomID," &
               "        ifnull(p.bomClass,'') as bomClass," &
               "        /*ifnull(p.vatinc,'N') as vatinc, */" &
               "        p.discount, " & fields &
               "       p.inventoryUoM," &
               "        p.ItemsPerUnit," &
               "        p.taxCode," &
               "        p.taxAmount," &
               "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
               " else p.lineTotalForeign end),0)),6) as lineTotal," &
               "        p.lineCurrency," &
               "        p.currencyCode," &
               "        p.wrhse," &
               "        p.lineID " &
               "From PurchaseQuotationl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' " &
                "       and ( " &
            "                (ifnull(p.bomID,'0') = 0) " &
            "                or " &
            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
            "           ) " &
            "Order by p.dtAdded desc "
        End If


        ' dtg is only read for the sums below. dt still drives the grid and the doc type lock.
        dtg = dbUtil.GetSQLQuery(xSQL, Session("dbName"))


        ' These three running totals start at zero, so an empty result leaves every total at 0.
        Dim totalSum As Double = 0
        Dim qtySum As Double = 0
        Dim totalTax As Double = 0
        For Each r In dtg.Rows
            ' Quantity times unit price is summed. For example, lines priced 10
            ' and 5 with quantities 3 and 2 give 40.
            totalSum += r("qty") * r("uprice")
            qtySum += r("qty")
            ' Tax is added per line as stored. Currency conversion happens once, on the total,
            ' further down.
            totalTax += r("taxAmount")
        Next

        ' The document currency box mirrors the currency combo's current selection.
        txtDocCurrency.Text = cboCurrency.SelectedValue


        ' Once the grid holds any line, the document type can no longer be changed.
        If dt.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        ' The raw sum is stored unformatted here. ComputeTotalPaymentDue rounds it to two decimals
        ' afterwards.
        txtTotalBeforeDiscount.Text = totalSum

        '******************************************************

        If cboCurrency.SelectedValue = "" Then

            ' With no currency chosen, the summed tax is kept as is.
            txtTax.Text = totalTax
        ElseIf cboCurrency.SelectedValue <> "PHP" Then

            ' For any currency other than PHP, the tax total is scaled by the exchange-rate box.
            ' For example, tax 10 at rate 56 gives 560.
            txtTax.Text = totalTax * txtExchangeRate.Text
        Else

            ' For PHP, the tax total is used unchanged.
            txtTax.Text = totalTax
        End If


        ' This must run after the boxes above are set, because it reads them back from their text.
        ComputeTotalPaymentDue()
    End Sub

    ''' <summary>
    ''' Rewrites four amount boxes in place and then computes the payment due. It can be called on
    ''' its own, since every value is taken from the boxes' text.
    ''' </summary>
    Sub ComputeTotalPaymentDue()

        ' A numeric value is reformatted with two decimals and digit grouping; any other text
        ' becomes "0.00". This guarantees the CDbl calls at the end have a number to parse.
        If IsNumeric(txtTotalBeforeDiscount.Text) Then

            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)

        Else

            txtTotalBeforeDiscount.Text = "0.00"
        End If

        ' The discount box is normalized the same way, so an empty or non-numeric discount counts
        ' as zero.
        If IsNumeric(txtDiscount.Text) Then

            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)

        Else

            txtDiscount.Text = "0.00"
        End If

        ' The freight box is normalized the same way, defaulting to "0.00".
        If IsNumeric(txtFreight.Text) Then

            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)

        Else

            txtFreight.Text = "0.00"
        End If

        ' The tax box is normalized last. It may already hold the exchange-converted total set by
        ' PopulateItems.
        If IsNumeric(txtTax.Text) Then

            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)

        Else

            txtTax.Text = "0.00"
        End If

        ' Total due is before-discount plus freight plus tax minus discount. For example, 1,000.00
        ' + 50.00 + 120.00 − 20.00 gives 1,150.00. CDbl reads the grouped text written just above.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)

    End Sub

End Class
