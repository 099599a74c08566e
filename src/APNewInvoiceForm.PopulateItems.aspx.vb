' Loads the current AP invoice's lines into the gvList grid and recomputes the header totals from
' them. It chooses one of four line queries based on two things: whether the document type is
' Service, and whether Session("transNo") is empty (unsaved draft lines) or holds a saved
' transaction. User-defined columns from CustomFields are spliced into each query. After binding
' and setting column visibility, it runs a second query over the same lines to sum line totals,
' tax and withholding-liable amounts. It writes those sums to textboxes before calling
' PopulateWithHoldingTax and ComputeTotalPaymentDue, so both calls see the values computed here.
Imports MySql.Data.MySqlClient
Imports QCore

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' When sortExpression is given, the rows are bound through a DataView sorted on it. The
    ''' direction flips on each such call via the shared SortDirection value. When it is Nothing,
    ''' rows keep the query's dtAdded, ID order.
    ''' </summary>
    Public Sub PopulateItems(Optional ByVal sortExpression As String = Nothing)

        Dim ldt As New Data.DataTable
        ' The BasePage instance is used here only to run queries through GetSQLQuery against the
        ' session's database.
        Dim GP As New BasePage
        Dim SQL As String = ""
        Dim SQLAlias As String = ""

        Dim dtAliasName As New DataTable
        ' Each row returned by CustomFields for the line table supplies an aliasID, which becomes
        ' a U_ column in every query below.
        dtAliasName = CustomFields(g_TableNameLine)

        ' Builds a comma-terminated column list. For example, aliasIDs "A" and "B" give
        ' "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,". The trailing comma is needed because
        ' each query inserts SQLAlias directly before another column. With no custom fields it
        ' stays empty and adds nothing.
        For Each row As Data.DataRow In dtAliasName.Rows
            If Trim(SQLAlias) = "" Then
                SQLAlias = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            Else
                SQLAlias = SQLAlias & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            End If
        Next

        Dim sqlstring As String = ""
        ' For Service documents, itemcd holds an account code, so the display name is looked up in
        ' OACT. No Item join is made, so UgpEntry and itmsgrpcod are fixed at '-1' and 0.
        If cboDocType.SelectedValue = "Service" Then
            ' An empty transNo means draft lines not yet tied to a transaction. These are matched
            ' by transno='' and lnstatus='' and limited to the session's branch and user, so each
            ' user sees only their own drafts for that branch.
            If Session("transNo") = "" Then
                ' openQty is reported as qty for drafts. lineTotal takes lineTotalLocal when
                ' lineCurrency is 'PHP', otherwise lineTotalForeign, as text with six decimals.
                ' The bomID condition keeps lines with no BOM (null or 0) and BOM lines classed
                ' 'FG', so other BOM lines never appear.
                SQL = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.qty as openQty, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       '-1' as UgpEntry, " & _
                "       0 as itmsgrpcod, " & _
                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass, " & _
                "       ifnull(p.wTax,'N') as wTax, " & _
                "       IFNULL(vatinc, '') as vatinc, " & _
                "       p.discount, " & _
                SQLAlias + _
                "       p.inventoryUoM, " & _
                "       ifnull(p.ItemsPerUnit,0) as ItemsPerUnit, " & _
                "       p.taxCode, " & _
                "       p.taxAmount, " & _
                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                "       p.lineCurrency, " & _
                "       p.currencyCode, " & _
                "       p.wrhse, " & _
                "       p.id as id, " & _
                "       ifnull(p.basedLineID,0) as basedLineID, " & _
                "       ifnull(ocrCode,'') as ocrCode, " & _
                "       ifnull(ocrCode2, '') as ocrCode2, " & _
                "       ifnull(ocrCode3,'') as ocrCode3, " & _
                "       ifnull(ocrCode4,'') as ocrCode4, " & _
                "       ifnull(ocrCode5,'') as ocrCode5 " & _
                "From apinvoicel p where p.transno='' " & _
                "       and p.lnstatus='' " & _
                "       and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" & _
                "       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " & _
                "       and ( " & _
                "                (ifnull(p.bomID,'0') = 0) " & _
                "                or " & _
                "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                "           ) " & _
                "Order by p.dtAdded,p.id  "
            Else
                ' For a saved transaction, lines are matched by transno alone, with no branch,
                ' user or lnstatus filter. The stored openQty is used instead of qty.
                SQL = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.openQty, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       '-1' as UgpEntry, " & _
                "       0 as itmsgrpcod, " & _
                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass, " & _
                "       ifnull(p.wTax,'N') as wTax, " & _
                "       IFNULL(vatinc, '') as vatinc, " & _
                "       p.discount, " & _
                SQLAlias + _
                "       p.inventoryUoM, " & _
                "       ifnull(p.ItemsPerUnit,0) as ItemsPerUnit, " & _
                "       p.taxCode, " & _
                "       p.taxAmount, " & _
                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                "       p.lineCurrency, " & _
                "       p.currencyCode, " & _
                "       p.wrhse, " & _
                "       p.ID as id, " & _
                "       ifnull(p.basedLineID,0) as basedLineID, " & _
                "       ifnull(ocrCode,'') as ocrCode, " & _
                "       ifnull(ocrCode2, '') as ocrCode2, " & _
                "       ifnull(ocrCode3,'') as ocrCode3, " & _
                "       ifnull(ocrCode4,'') as ocrCode4, " & _
                "       ifnull(ocrCode5,'') as ocrCode5 " & _
                "From apinvoicel p where p.transno='" & MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' " & _
                "       and ( " & _
                "                (ifnull(p.bomID,'0') = 0) " & _
                "                or " & _
                "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                "           ) " & _
                "Order by p.dtAdded,p.ID  "
            End If
        Else

            If Session("transNo") = "" Then
                ' For non-Service drafts, the Item left join supplies UgpEntry and itmsgrpcod.
                ' Lines with no matching item still appear, with '-1' and 0, and the name column
                ' is simply itemnm.
                SQL = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       p.itemnm as name, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.qty as openQty, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass, " & _
                "       ifnull(p.wTax,'N') as wTax, " & _
                "       IFNULL(vatinc, '') as vatinc, " & _
                "       p.discount, " & _
                "       p.inventoryUoM, " & _
                "       ifnull(p.ItemsPerUnit,0) as ItemsPerUnit, " & _
                "       p.taxCode, " & SQLAlias + _
                "       p.taxAmount, " & _
                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                "       p.lineCurrency, " & _
                "       p.currencyCode, " & _
                "       p.wrhse, " & _
                "       p.ID as id, " & _
                "       ifnull(p.basedLineID,0) as basedLineID, " & _
                "       ifnull(ocrCode,'') as ocrCode, " & _
                "       ifnull(ocrCode2, '') as ocrCode2, " & _
                "       ifnull(ocrCode3,'') as ocrCode3, " & _
                "       ifnull(ocrCode4,'') as ocrCode4, " & _
                "       ifnull(ocrCode5,'') as ocrCode5 " & _
                "From apinvoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
                "       and p.lnstatus='' " & _
                "       and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" & _
                "       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " & _
                "       and ( " & _
                "                (ifnull(p.bomID,'0') = 0) " & _
                "                or " & _
                "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                "           ) " & _
                "Order by p.dtAdded,p.ID  "
            Else
                ' Same as the non-Service draft query, but it selects a saved transaction's lines
                ' by transno and uses their stored openQty.
                SQL = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       p.itemnm as name, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.openQty, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass, " & _
                "       ifnull(p.wTax,'N') as wTax, " & _
                "       IFNULL(vatinc, '') as vatinc, " & _
                "       p.discount, " & _
                SQLAlias + _
                "       p.inventoryUoM, " & _
                "       ifnull(p.ItemsPerUnit,0) as ItemsPerUnit, " & _
                "       p.taxCode, " & _
                "       p.taxAmount, " & _
                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                "       p.lineCurrency, " & _
                "       p.currencyCode, " & _
                "       p.wrhse, " & _
                "       p.ID as id, " & _
                "       ifnull(p.basedLineID,0) as basedLineID, " & _
                "       ifnull(ocrCode,'') as ocrCode, " & _
                "       ifnull(ocrCode2, '') as ocrCode2, " & _
                "       ifnull(ocrCode3,'') as ocrCode3, " & _
                "       ifnull(ocrCode4,'') as ocrCode4, " & _
                "       ifnull(ocrCode5,'') as ocrCode5 " & _
                "From apinvoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' " & _
                "       and ( " & _
                "                (ifnull(p.bomID,'0') = 0) " & _
                "                or " & _
                "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                "           ) " & _
                "Order by p.dtAdded,p.ID  "
            End If

        End If

        ' ldt drives the grid, the header defaults and the document-type lock further down.
        ldt = GP.GetSQLQuery(SQL, Session("dbName"))
        If Not sortExpression Is Nothing Then
            Dim dv As DataView = ldt.AsDataView()
            ' Any value other than "ASC", including an unset one, becomes "ASC". So repeated sorts
            ' alternate: ASC, DESC, ASC.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = ldt
        End If
        ' Column visibility is set after binding. The indices below refer to positions in gvList's
        ' column collection, so reordering the grid's columns changes which ones are affected.
        gvList.DataBind()
        ' The warehouse and default VAT-inclusive selections are taken from the first line only.
        ' With no lines, the controls keep their current values.
        If ldt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = ldt.Rows(0)("wrhse").ToString()
            cboDefVatInc.SelectedValue = ldt.Rows(0)("vatinc").ToString()
        End If

        ' The column at index 13 and the add-item button are shown only while the lines are still
        ' a draft.
        If Session("transNo") = "" Then
            gvList.Columns(13).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(13).Visible = False
            btnAddItem.Visible = False
        End If

        ' This block runs after the draft check above, so its setting for column 13 takes
        ' precedence. Column 13 is hidden for Service and shown otherwise, regardless of transNo.
        If cboDocType.SelectedValue = "Service" Then
            gvList.Columns(4).Visible = False
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False
            gvList.Columns(13).Visible = False
            gvList.Columns(15).Visible = False
            gvList.Columns(17).Visible = False

        Else
            ' Non-Service documents hide column 3 and show the quantity, unit and item-related
            ' columns.
            gvList.Columns(3).Visible = False
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = True
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = True
            gvList.Columns(9).Visible = True
            gvList.Columns(13).Visible = True
            gvList.Columns(16).Visible = True
            gvList.Columns(20).Visible = True
            gvList.Columns(23).Visible = True
            gvList.Columns(24).Visible = True

        End If

        ' wdt is a separate read of the same line set used for totals. Its vatinc defaults to 'N'
        ' rather than '', and it adds wtaxAmount. Its row filters match the grid queries, but it
        ' always left joins Item and has no Service variant.
        Dim wdt As New Data.DataTable

        If Session("transNo") = "" Then
            ' Draft lines are filtered by empty transno and lnstatus, branch and user, matching
            ' the grid's draft queries.
            SQL = "select p.serNo, " & _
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
             "       p.inventoryUoM, " & _
             "       p.ItemsPerUnit, " & _
             "       p.taxCode, " & _
             "       ifnull(p.taxAmount,0) as taxAmount, " & _
             "       ifnull(p.wTax,'N') as wTax, " & _
             "       ifnull(p.vatinc,'N') as vatinc, " & _
             "       ifnull(p.wtaxAmount,0) as wtaxAmount, " & _
             "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
             "       p.lineCurrency, " & _
             "       p.currencyCode, " & _
             "       p.wrhse, " & SQLAlias + _
             "       p.ID as id, " & _
             "       p.ocrCode, " & _
             "       p.ocrCode2, " & _
             "       p.ocrCode3 " & _
             "From apinvoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
             "       and p.lnstatus='' " & _
             "       and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" & _
             "       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " & _
             "       and ( " & _
             "                (ifnull(p.bomID,'0') = 0) " & _
             "                or " & _
             "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
             "           ) " & _
             "Order by p.dtAdded,p.ID "
        Else
            ' Saved lines are filtered by transno only, matching the grid's saved queries.
            SQL = "select p.serNo, " & _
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
             "       p.inventoryUoM, " & SQLAlias + _
             "       p.ItemsPerUnit, " & _
             "       p.taxCode, " & _
             "       ifnull(p.taxAmount,0) as taxAmount, " & _
             "       ifnull(p.wTax,'N') as wTax, " & _
             "       ifnull(p.vatinc,'N') as vatinc, " & _
             "       ifnull(p.wtaxAmount,0) as wtaxAmount, " & _
             "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
             "       p.lineCurrency, " & _
             "       p.currencyCode, " & _
             "       p.wrhse, " & _
             "       p.ID as id, " & _
             "       p.ocrCode, " & _
             "       p.ocrCode2, " & _
             "       p.ocrCode3 " & _
             "From apinvoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' " & _
             "       and ( " & _
             "                (ifnull(p.bomID,'0') = 0) " & _
             "                or " & _
             "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
             "           ) " & _
             "Order by p.dtAdded,p.ID "
        End If

        ' The rows here feed only the running totals below and the exchange-rate textbox; nothing
        ' is bound from this table.
        wdt = GP.GetSQLQuery(SQL, Session("dbName"))

        Dim totalExpTaxAmount As Double = 0
        Dim totalExpAmount As Double = 0
        Dim nonTaxableAmount As Double = 0
        Dim taxableAmount As Double = 0
        Dim wTaxNetCashou As Double = 0

        ' Totals include every returned line. txtExchangeRate is overwritten on each row, so the
        ' last line's rate is what remains displayed.
        For Each row As DataRow In wdt.Rows

            totalExpAmount += row("lineTotal")
            totalExpTaxAmount += row("taxAmount")
            txtExchangeRate.Text = FormatNumber(CDbl(row("exchangeRate")), 6)

            ' Only lines flagged wTax 'Y' count toward the withholding-liable amounts. Each such
            ' line's base is uprice × qty less its discount percentage.
            If row("wTax") = "Y" Then
                If row("vatinc") = "Y" Then
                    ' When the price already includes VAT, the discounted amount is the gross. The
                    ' net is that amount minus taxAmount. Example: uprice 100, qty 2, discount 10
                    ' gives 200 − 20 = 180 gross; with taxAmount 19.29 the net is 160.71.
                    taxableAmount += ((CDbl(row("uprice")) * CDbl(row("qty")))) - ((CDbl(row("uprice")) * CDbl(row("qty"))) * (CDbl(row("discount")) / 100))
                    wTaxNetCashou += ((CDbl(row("uprice")) * CDbl(row("qty")))) - ((CDbl(row("uprice")) * CDbl(row("qty"))) * (CDbl(row("discount")) / 100)) - CDbl(row("taxAmount"))
                Else
                    ' When the price excludes VAT, the gross adds taxAmount and the net is the
                    ' discounted amount itself. Example: 180 plus tax 21.6 gives 201.6 gross and
                    ' 180 net.
                    taxableAmount += (CDbl(row("uprice")) * CDbl(row("qty"))) - ((CDbl(row("uprice")) * CDbl(row("qty"))) * (CDbl(row("discount")) / 100)) + CDbl(row("taxAmount"))
                    wTaxNetCashou += (CDbl(row("uprice")) * CDbl(row("qty"))) - ((CDbl(row("uprice")) * CDbl(row("qty"))) * (CDbl(row("discount")) / 100))
                End If
            End If

        Next


        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' Once any line exists, the document type is locked, because it decides which set of
        ' queries and columns applies to those lines.
        If ldt.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        ' Both withholding-liable fields are filled before PopulateWithHoldingTax is called, so
        ' that call reads this round's values.
        txtWTaxLiableGross.Text = taxableAmount
        txtWTaxLiableNet.Text = wTaxNetCashou

        PopulateWithHoldingTax()

        ' Holds the summed lineTotal for now. It is reduced by the tax total a few steps later.
        txtTotalBeforeDiscount.Text = totalExpAmount


        ' txtTax receives the summed line taxAmount in every currency case.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = totalExpTaxAmount
        Else
            If cboCurrency.SelectedValue <> "PHP" Then
                txtTax.Text = totalExpTaxAmount
            Else
                txtTax.Text = totalExpTaxAmount
            End If
        End If
        ' The pre-discount total is the summed line totals less the summed tax. For example, line
        ' totals of 1120 with tax of 120 give 1000. Both values are read back from the textboxes,
        ' so they must parse as numbers.
        txtTotalBeforeDiscount.Text = CDbl(txtTotalBeforeDiscount.Text) - CDbl(txtTax.Text)
        ' Called last, after the tax and pre-discount totals have been written to their textboxes.
        ComputeTotalPaymentDue()

    End Sub

End Class
