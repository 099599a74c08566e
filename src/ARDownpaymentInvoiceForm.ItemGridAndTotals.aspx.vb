' Loads the line items of an AR downpayment invoice into the grid and works out the totals shown
' on the form. PopulateItems picks either the current user's unsaved draft lines on this branch
' (no transaction number in session) or the lines of a saved transaction, and binds them to
' gvList. It then runs a wider query to sum line totals, tax and withholding tax, and stores the
' first line's tax-group rate in Session("taxrate"). It ends by calling ComputeTotalPaymentDue,
' which reads that session rate, tidies the total fields and writes the payment due.
Imports MySql.Data.MySqlClient

Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Converts the value to text with Convert.ToString, then escapes it with
    ''' MySqlHelper.EscapeString so it can be placed between single quotes in the SQL strings below.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    ''' <summary>
    ''' Quotes an identifier in MySQL backticks and doubles any backtick inside it, so "U_a`b"
    ''' becomes "`U_a``b`" and the name stays a single column reference.
    ''' </summary>
    Private Shared Function SqlName(ByVal value As Object) As String
        Return "`" & Convert.ToString(value).Replace("`", "``") & "`"
    End Function

    ''' <summary>
    ''' Fills the item grid and the document totals, then hands off to ComputeTotalPaymentDue, which
    ''' depends on the Session("taxrate") value set here.
    ''' </summary>
    Public Sub PopulateItems()

        Dim data As New DataTable
        Dim b As New BasePage
        Dim sqlState As String = ""
        Dim sqlUDF As String = ""
        Dim DT As New DataTable
        ' Each custom-field row adds one "ifnull(`U_alias`,'') as `U_alias`," entry with a
        ' trailing comma, so the list can be spliced in just before the next fixed column. With no
        ' custom fields it stays empty and the queries read as if the splice were not there.
        DT = CustomFields(g_TableNameLine)
        For Each r In DT.Rows
            If Trim(sqlUDF) = "" Then
                sqlUDF = "ifnull(" & SqlName("U_" & r("aliasID")) & ",'') as " & SqlName("U_" & r("aliasID")) & ","
            Else
                sqlUDF = sqlUDF & "ifnull(" & SqlName("U_" & r("aliasID")) & ",'') as " & SqlName("U_" & r("aliasID")) & ","
            End If
        Next

        ' With no transaction number, the query reads draft lines: empty transno and lnstatus,
        ' limited to the session's branch and user. BOM lines are shown only when bomID is 0 or
        ' the class is 'FG'. Because AND binds tighter than OR, this means bomID = 0, or a nonzero
        ' bomID together with 'FG'. Component lines of a BOM are therefore left out.
        If Session("transNo") = "" Then
            ' lineTotal takes lineTotalLocal when the line currency is 'PHP' and lineTotalForeign
            ' otherwise. MySQL FORMAT returns text with two decimals and grouping commas, for
            ' example 1234.5 becomes '1,234.50'.
            sqlState = "select p.serNo," & _
                                   "       p.itemcd," & _
                                   "       p.itemnm," & _
                                   "       p.qty," & _
                                   "        IFNULL(p.openQty, 0) AS openQty ," & _
                                   "       ifnull(p.UoMCode,'') as UoMCode," & _
                                   "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                                   "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                                   "       ifnull(p.bomID,'0') as bomID," & _
                                   "       ifnull(p.bomClass,'') as bomClass," & _
                                   "       ifnull(p.wTax,'N') as wTax," & _
                                   "       ifnull(p.vatinc,'N') as vatinc," & _
                                   "       ifnull(p.discount, 0) AS discount," & _
                                   "       p.inventoryUoM," & _
                                   "       p.ItemsPerUnit," & _
                                   "       p.taxCode, " & _
                                    sqlUDF & _
                                   "       p.taxAmount," & _
                                   "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                                   "       p.lineCurrency," & _
                                   "       p.currencyCode," & _
                                   "       p.wrhse," & _
                                   "       p.invlID as id," & _
                                   "       ifnull(ocrCode,'') as ocrCode," & _
                                   "       ifnull(ocrCode2, '') as ocrCode2," & _
                                   "       ifnull(ocrCode3,'') as ocrCode3," & _
                                   "       ifnull(ocrCode4,'') as ocrCode4," & _
                                   "       ifnull(ocrCode5,'') as ocrCode5," & _
                                   "        IFNULL(p.discountAmount, 0) AS discountAmount " & _
                                   "From ardownpaymentinvoicel p " & _
                                   "Left Join Item I on p.itemcd = I.itmcode " & _
                                   "where p.transno=''" & _
                                   "       and p.lnstatus=''" & _
                                   "       and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                                   "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                                   "       and ( " & _
                                   "                (ifnull(p.bomID,'0') = 0) " & _
                                   "                or " & _
                                   "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                                   "           ) " & _
                                   "Order by p.dtAdded desc "
        Else
            ' Saved transactions are matched on transno alone, with the same BOM filter, so the
            ' user and branch of the viewer do not narrow the rows.
            sqlState = "select p.serNo," & _
                       "       p.itemcd," & _
                       "       p.itemnm," & _
                       "       p.qty," & _
                       "       IFNULL(p.openQty, 0) AS openQty," & _
                       "       ifnull(p.UoMCode,'') as UoMCode," & _
                       "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                       "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                       "       ifnull(p.bomID,'0') as bomID," & _
                       "       ifnull(p.bomClass,'') as bomClass," & _
                       "       ifnull(p.wTax,'N') as wTax," & _
                       "       ifnull(p.vatinc,'N') as vatinc, " & _
                        sqlUDF & _
                       "       ifnull(p.discount, 0) AS discount," & _
                       "       p.inventoryUoM," & _
                       "       p.ItemsPerUnit," & _
                       "       p.taxCode," & _
                       "       p.taxAmount," & _
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                       "       p.lineCurrency," & _
                       "       p.currencyCode," & _
                       "       p.wrhse," & _
                       "       p.invlID as id," & _
                       "       ifnull(ocrCode,'') as ocrCode," & _
                       "       ifnull(ocrCode2, '') as ocrCode2," & _
                       "       ifnull(ocrCode3,'') as ocrCode3," & _
                       "       ifnull(ocrCode4,'') as ocrCode4," & _
                       "       ifnull(ocrCode5,'') as ocrCode5," & _
                       "        IFNULL(p.discountAmount, 0) AS discountAmount " & _
                       "From ardownpaymentinvoicel p " & _
                       "Left Join Item I on p.itemcd = I.itmcode " & _
                       "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                       "       and ( " & _
                       "                (ifnull(p.bomID,'0') = 0) " & _
                       "                or " & _
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                       "           ) " & _
                       "Order by p.dtAdded desc "
        End If

        ' Rows come back newest first (dtAdded desc), so row 0 below is the most recently added
        ' line.
        data = b.GetSQLQuery(sqlState, Session("dbName"))

        gvList.DataSource = data
        gvList.DataBind()

        ' The warehouse and VAT-inclusive dropdowns take their defaults from the newest line. A
        ' value missing from a dropdown's items would make SelectedValue throw.
        If data.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = data.Rows(0).Item("wrhse").ToString
            cboDefVatInc.SelectedValue = data.Rows(0).Item("vatinc").ToString
        End If

        ' Column 14 and the add-item link end up hidden in both branches.
        If Session("transNo") = "" Then
            gvList.Columns(14).Visible = False
            AddItemLink.Visible = False
        Else
            gvList.Columns(14).Visible = False
            AddItemLink.Visible = False
        End If


        'Get total docAmount
        Dim dt_Total As New DataTable
        If Session("transNo") = "" Then
            ' This query uses the same filters as the grid query, but it adds wtaxAmount, keeps
            ' six decimals on the exchange rate, and leaves out the ocrCode columns. It is used
            ' only to build totals.
            sqlState = "select p.serNo," & _
                       "       p.itemcd," & _
                       "       p.itemnm," & _
                       "       p.qty," & _
                       "       IFNULL(p.openQty, 0) AS openQty," & _
                       "       ifnull(p.UoMCode,'') as UoMCode," & _
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                       "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                       "       ifnull(p.bomID,'0') as bomID," & _
                       "       ifnull(p.bomClass,'') as bomClass," & _
                       "       ifnull(p.discount, 0) AS discount," & _
                       "       p.inventoryUoM," & _
                       "       p.ItemsPerUnit," & _
                       "       p.taxCode, " & _
                       sqlUDF & _
                       "       p.taxAmount," & _
                       "       ifnull(p.wtaxAmount,0) as wtaxAmount," & _
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                       "       p.lineCurrency," & _
                       "       p.currencyCode," & _
                       "       p.wrhse," & _
                       "       p.invlID as id," & _
                       "        IFNULL(p.discountAmount, 0) AS discountAmount " & _
                       "From ardownpaymentinvoicel p " & _
                       "Left Join Item I on p.itemcd = I.itmcode " & _
                       "where p.transno=''" & _
                       "       and p.lnstatus=''" & _
                       "       and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                       "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                       "       and ( " & _
                       "                (ifnull(p.bomID,'0') = 0) " & _
                       "                or " & _
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                       "           ) " & _
                       "Order by p.dtAdded desc "
        Else
            sqlState = "select p.serNo," & _
                       "       p.itemcd," & _
                       "       p.itemnm," & _
                       "       p.qty," & _
                       "       IFNULL(p.openQty, 0) AS openQty," & _
                       "       ifnull(p.UoMCode,'') as UoMCode," & _
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                       "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                       "       ifnull(p.bomID,'0') as bomID," & _
                       "       ifnull(p.bomClass,'') as bomClass," & _
                       "       ifnull(p.discount, 0) AS discount, " & _
                       sqlUDF & _
                       "       p.inventoryUoM," & _
                       "       p.ItemsPerUnit," & _
                       "       p.taxCode," & _
                       "       p.taxAmount," & _
                       "       ifnull(p.wtaxAmount,0) as wtaxAmount," & _
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                       "       p.lineCurrency," & _
                       "       p.currencyCode," & _
                       "       p.wrhse," & _
                       "       p.invlID as id," & _
                       "        IFNULL(p.discountAmount, 0) AS discountAmount " & _
                       "From ardownpaymentinvoicel p " & _
                       "Left Join Item I on p.itemcd = I.itmcode " & _
                       "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                       "       and ( " & _
                       "                (ifnull(p.bomID,'0') = 0) " & _
                       "                or " & _
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                       "           ) " & _
                       "Order by p.dtAdded desc "
        End If

        dt_Total = b.GetSQLQuery(sqlState, Session("dbName"))

        'get tax rate
        If dt_Total.Rows.Count > 0 Then
            ' The tax rate comes from the tax code of the newest line only. If there are no lines,
            ' Session("taxrate") keeps whatever value it held before.
            sqlState = "select rate from taxgroup where code='" & SqlText(dt_Total.Rows(0).Item("taxcode")) & "'"
            data = b.GetSQLQuery(sqlState, Session("dbName"))

            If data.Rows.Count > 0 Then
                Session("taxrate") = data.Rows(0).Item("rate").ToString
            Else
                ' An unknown tax code gives a rate of 0, so ComputeTotalPaymentDue will then work
                ' out a tax of zero.
                Session("taxrate") = 0
            End If
        End If

        Dim totalBefDisc As Double = 0
        Dim totalTaxAmount As Double = 0
        Dim wtaxAmount As Double = 0
        Dim warehouse = "0"

        ' The loop runs newest to oldest, so the exchange rate and warehouse that remain are those
        ' of the oldest line. With no rows, the warehouse stays "0".
        For Each dRow In dt_Total.Rows
            totalBefDisc = totalBefDisc + CDbl(dRow("lineTotal"))
            totalTaxAmount += CDbl(dRow("taxAmount"))
            wtaxAmount += CDbl(dRow("wtaxAmount"))
            txtExchangeRate.Text = FormatNumber(CDbl(dRow("exchangeRate")), 6)
            warehouse = dRow("wrhse")
        Next
        ' This overwrites the warehouse chosen from the newest line at the top of the method.
        cboWarehouse.SelectedValue = warehouse
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' When lines exist, data now holds the taxgroup lookup. The document type and exchange
        ' rate therefore lock only if the first line's tax code matched a tax group. With no
        ' lines, data still holds the grid rows.
        If data.Rows.Count > 0 Then
            cboDocType.Enabled = False
            txtExchangeRate.Enabled = False
        End If

        txtTotalBeforeDiscount.Text = totalBefDisc

        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = totalTaxAmount
            txtWtaxAmount.Text = wtaxAmount
        Else
            ' For non-PHP currencies only the withholding tax is multiplied by the exchange rate.
            ' For example, 10 at a rate of 56.5 shows as 565. Tax is left as summed.
            If cboCurrency.SelectedValue <> "PHP" Then
                txtTax.Text = totalTaxAmount
                txtWtaxAmount.Text = wtaxAmount * txtExchangeRate.Text
            Else
                txtTax.Text = totalTaxAmount
                txtWtaxAmount.Text = wtaxAmount
            End If
        End If

        ' The line totals include tax, so the tax is taken off here. For example, lines totalling
        ' 1,120 with 120 tax give 1,000 before discount.
        txtTotalBeforeDiscount.Text = CDbl(txtTotalBeforeDiscount.Text) - CDbl(txtTax.Text)

        ComputeTotalPaymentDue()
    End Sub

    ''' <summary>
    ''' Works out the payment due from the total-field text boxes and Session("taxrate"). Tax is
    ''' recomputed here, replacing the summed tax that PopulateItems wrote.
    ''' </summary>
    Public Sub ComputeTotalPaymentDue()

        ' Every amount box is first reformatted to two decimals, and anything non-numeric becomes
        ' "0.00". This lets the CDbl calls below always parse.
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtTax.Text) Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)
        Else
            txtTax.Text = "0.00"
        End If

        If IsNumeric(txtWtaxAmount.Text) Then
            txtWtaxAmount.Text = FormatNumber(CDbl(txtWtaxAmount.Text), 2)
        Else
            txtWtaxAmount.Text = "0.00"
        End If


        Dim discount As Double
        ' When the default is VAT-inclusive and a discount is entered, the discount is reduced to
        ' its pre-VAT base by dividing by 1.12. For example, 112 becomes 100.
        If cboDefVatInc.SelectedValue = "Y" And CDbl(txtDiscount.Text) <> 0 Then
            discount = (txtDiscount.Text / 1.12)
        Else
            discount = txtDiscount.Text
        End If

        Dim sqlStatement As String
        Dim dt As New DataTable
        Dim b As New BasePage

        ' This checks whether the customer belongs to the ONREG, VOX or VOZ VAT group. Any
        ' matching row switches to the no-tax path.
        sqlStatement = "select ECVatGroup from customer where `code` = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' AND ECVatGroup IN ('ONREG','VOX','VOZ') "

        dt = b.GetSQLQuery(sqlStatement, Session("dbname"))


        ' For those customers tax is zero and the discount is used exactly as entered, with no
        ' 1.12 adjustment.
        If dt.Rows.Count > 0 Then
            txtTax.Text = 0
            discount = txtDiscount.Text
        Else
            ' For example, 1,000 before discount at a rate of 12 gives 120.00 tax. If
            ' Session("taxrate") was never set, this arithmetic fails.
            txtTax.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) * (Session("taxrate") / 100), 2)
        End If

        ' Payment due is the total before discount, minus the discount, plus tax and freight. For
        ' example, 1,000 - 100 + 120 + 50 = 1,070.00. The withholding tax does not enter this sum.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) - discount + CDbl(txtTax.Text) + CDbl(txtFreight.Text), 2)

    End Sub


End Class
