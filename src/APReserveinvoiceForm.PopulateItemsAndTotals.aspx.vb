' Loads the lines of an AP invoice for display and derives the invoice's summary totals.
' PopulateItems first builds a column list from the custom fields of g_TableNameLine. It then runs
' two queries over apinvoicel, chosen by Session values: the first fills the grid, and the second
' feeds the totals loop. It ends by calling ComputeTotalPaymentDue, which normalizes the total
' boxes to two decimals and computes the payment due. An empty Session("transNo") means unsaved
' draft lines scoped to the session's branch and user; otherwise the lines of that saved
' transaction are read.
Imports MySql.Data.MySqlClient

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Converts the value with Convert.ToString and escapes it with MySqlHelper.EscapeString. The
    ''' result is only ever placed between the single quotes of the concatenated SQL below; it does
    ''' not add quotes itself.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    Public Sub PopulateItems()
        Dim dt As New DataTable
        Dim objBasePage As New BasePage
        Dim QueryString As String = ""
        Dim QueryStringDetailSelect As String = ""
        Dim dtAddCols As New DataTable

        ' Each custom field row adds "ifnull(U_<aliasID>,'') as U_<aliasID>," with a trailing
        ' comma so the fragment can sit between fixed columns. For aliasIDs A and B it becomes
        ' "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,". When there are no rows the fragment
        ' stays empty, and the surrounding columns still join correctly. Both branches of the If
        ' give the same text.
        dtAddCols = CustomFields(g_TableNameLine)
        For Each dr In dtAddCols.Rows
            If Trim(QueryStringDetailSelect) = "" Then
                QueryStringDetailSelect = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                QueryStringDetailSelect = QueryStringDetailSelect & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If
        Next dr


        ' Draft mode reads lines with an empty transno and empty lnstatus for the session's branch
        ' and user. Here openQty is simply a copy of qty.
        If Session("transNo") = "" Then
            ' Because AND binds tighter than OR, the BOM filter keeps lines with no BOM (bomID
            ' null or 0) plus BOM lines whose class is 'FG'. lineTotal takes lineTotalLocal when
            ' lineCurrency is 'PHP' and lineTotalForeign otherwise. Both the line total and the
            ' prices are formatted to six decimals; newest lines come first.
            QueryString = "select p.serNo, " & _
                                "       p.itemcd, " & _
                                "       p.itemnm, " & _
                                "       p.qty, " & _
                                "       p.qty as openQty, " & _
                                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                "       ifnull(p.bomID,'0') as bomID, " & _
                                "       ifnull(p.bomClass,'') as bomClass, " & _
                                "       p.discount, " & _
                                QueryStringDetailSelect & _
                                "       p.inventoryUoM, " & _
                                "       p.ItemsPerUnit, " & _
                                "       p.taxCode, " & _
                                "       p.taxAmount, " & _
                                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                "       p.lineCurrency, " & _
                                "       p.currencyCode, " & _
                                "       p.wrhse, " & _
                                "       p.iD as ID " & _
           "From apinvoicel p " & _
           "Left Join Item I on p.itemcd = I.itmcode " & _
           "where p.transno='' " & _
                  "       and p.lnstatus='' " & _
                  "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" & _
                  "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " & _
                  "       and ( " & _
                             "                (ifnull(p.bomID,'0') = 0) " & _
                             "                or " & _
                             "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "           ) " & _
      "Order by p.dtAdded desc "
        Else
            ' Saved mode filters on transno alone and reads the stored openQty column instead of
            ' copying qty. Unlike the draft query, it places inventoryUoM before the custom
            ' columns.
            QueryString = "select p.serNo, " & _
                                "       p.itemcd, " & _
                                "       p.itemnm, " & _
                                "       p.qty, " & _
                                "       p.openQty, " & _
                                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                "       ifnull(p.bomID,'0') as bomID, " & _
                                "       ifnull(p.bomClass,'') as bomClass, " & _
                                "       p.discount, " & _
                                "       p.inventoryUoM, " & _
                                QueryStringDetailSelect & _
                                "       p.ItemsPerUnit, " & _
                                "       p.taxCode, " & _
                                "       p.taxAmount, " & _
                                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                "       p.lineCurrency, " & _
                                "       p.currencyCode, " & _
                                "       p.wrhse, " & _
                                "       p.ID " & _
           "From apinvoicel p " & _
           "Left Join Item I on p.itemcd = I.itmcode " & _
           "where p.transno='" & EscapeSqlValue(Session("transNo")) & "' " & _
                  "       and ( " & _
                             "                (ifnull(p.bomID,'0') = 0) " & _
                             "                or " & _
                             "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "           ) " & _
      "Order by p.dtAdded desc "
        End If
        ' The grid is bound to this FG/no-BOM result, and dt is checked again further down to lock
        ' the document type.
        dt = objBasePage.GetSQLQuery(QueryString, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

        ' Both branches hide grid column 13 and the add-item link.
        If Session("transNo") = "" Then
            gvList.Columns(13).Visible = False
            AddItemLink.Visible = False
        Else
            gvList.Columns(13).Visible = False
            AddItemLink.Visible = False
        End If

        ' This second query repeats the first but also returns vatinc, defaulting to 'N'. Its BOM
        ' filter keeps 'RM' lines instead of 'FG'. Its rows are never shown; they only drive the
        ' tax and pre-discount totals below. In both modes its openQty is a copy of qty.
        Dim dtHead As New DataTable
        If Session("transNo") = "" Then
            QueryString = "select p.serNo, " & _
                                "       p.itemcd, " & _
                                "       p.itemnm, " & _
                                "       p.qty, " & _
                                "       p.qty as openQty, " & _
                                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                "       ifnull(p.bomID,'0') as bomID, " & _
                                "       ifnull(p.bomClass,'') as bomClass, " & _
                                "       ifnull(p.vatinc,'N') as vatinc, " & _
                                "       p.discount, " & _
                                QueryStringDetailSelect & _
                                "       p.inventoryUoM, " & _
                                "       p.ItemsPerUnit, " & _
                                "       p.taxCode, " & _
                                "       p.taxAmount, " & _
                                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                "       p.lineCurrency, " & _
                                "       p.currencyCode, " & _
                                "       p.wrhse, " & _
                                "       p.ID From apinvoicel p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='' " & _
                        "       and p.lnstatus='' " & _
                        "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" & _
                        "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " & _
                        "       and ( " & _
                            "                (ifnull(p.bomID,'0') = 0) " & _
                            "                or " & _
                            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " & _
                             "           ) " & _
                    "Order by p.dtAdded desc "

        Else
            QueryString = "select p.serNo, " & _
                                "       p.itemcd, " & _
                                "       p.itemnm, " & _
                                "       p.qty, " & _
                                "       p.qty as openQty, " & _
                                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                "       ifnull(p.bomID,'0') as bomID, " & _
                                "       ifnull(p.bomClass,'') as bomClass, " & _
                                "       ifnull(p.vatinc,'N') as vatinc, " & _
                                "       p.discount, " & _
                                QueryStringDetailSelect & _
                                "       p.inventoryUoM, " & _
                                "       p.ItemsPerUnit, " & _
                                "       p.taxCode, " & _
                                "       p.taxAmount, " & _
                                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                "       p.lineCurrency, " & _
                                "       p.currencyCode, " & _
                                "       p.wrhse, " & _
                                "       p.ID From apinvoicel p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='" & EscapeSqlValue(Session("transNo")) & "' " & _
                      "       and ( " & _
                                 "                (ifnull(p.bomID,'0') = 0) " & _
                                 "                or " & _
                                 "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " & _
                            "           ) " & _
                    "Order by p.dtAdded desc "

        End If
        dtHead = objBasePage.GetSQLQuery(QueryString, Session("dbName"))

        Dim totalVat As Double = 0.0
        Dim totalTax As Double = 0.0

        ' totalTax sums every row's taxAmount. txtExchangeRate is overwritten on each row, so it
        ' ends with the last row's rate, which is the oldest line given the descending dtAdded
        ' order; with no rows it is left unchanged.
        For Each dr In dtHead.Rows
            totalTax = totalTax + CDbl(dr("taxAmount"))

            txtExchangeRate.Text = FormatNumber(CDbl(dr("exchangeRate")), 2)

            ' A 'Y' vatinc line's total already includes tax, so the tax is removed before adding.
            ' For example, lineTotal 112 with taxAmount 12 adds 100, while a non-'Y' line with the
            ' same figures adds 112.
            If dr("vatinc") = "Y" Then
                totalVat = totalVat + (CDbl(dr("lineTotal")) - CDbl(dr("taxAmount")))
            Else
                totalVat = totalVat + CDbl(dr("lineTotal"))
            End If
        Next dr
        ' The document currency text simply mirrors the currency selection.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' Once the grid has any line, the document type can no longer be changed. Nothing here
        ' re-enables it when the grid is empty.
        If dt.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        ' The raw Double is assigned unformatted; ComputeTotalPaymentDue rounds it to two
        ' decimals.
        txtTotalBeforeDiscount.Text = totalVat

        ' Every currency branch assigns the same totalTax.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = totalTax
        Else
            If cboCurrency.SelectedValue = "PHP" Then
                txtTax.Text = totalTax
            Else
                txtTax.Text = totalTax
            End If
        End If

        ' This call runs last so that it sees the freshly written pre-discount and tax values.
        ComputeTotalPaymentDue()

    End Sub
    ''' <summary>
    ''' Each of the four input boxes is rewritten as a two-decimal number, or "0.00" when its text
    ''' is not numeric, so the final sum never parses bad input. The payment due is before-discount
    ''' plus freight plus tax minus discount. For example, 1000 + 50 + 120 - 70 gives 1100.00.
    ''' Discount and freight are not set by PopulateItems, so they keep whatever the page already
    ''' holds.
    ''' </summary>
    Public Sub ComputeTotalPaymentDue()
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

        ' The sum reads the boxes after they have been normalized above, so empty or text entries
        ' count as zero.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)
    End Sub

End Class
