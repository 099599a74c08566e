Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Loads the invoice lines twice. The first query binds gvList, optionally sorted, and drives
    ''' which columns show. The second reads the same lines again to derive the exchange rate, the
    ''' session tax rate, the withholding-liable amounts and the footer totals. When
    ''' Session("transNo") is empty the lines are this user's unsaved lines in the current branch;
    ''' otherwise they are the lines saved under that number. Passing Nothing keeps the query order
    ''' of dtAdded, then invlID.
    ''' </summary>
    Public Sub PopulateItems(Optional sortExpression As String = Nothing)
        Dim dtItems As New DataTable
        Dim bp As New BasePage
        Dim sql As String = ""
        Dim custom As String = ""

        Dim custFields As New DataTable
        ' Each user-defined line field becomes "ifnull(U_alias,'') as U_alias," with its trailing
        ' comma, so the text can be spliced in front of any later select item. For aliases Color
        ' and Size the fragment is "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,".
        ' With no fields it stays empty and the queries are unchanged. Both branches produce the
        ' same text, because the first pass starts from an empty string.
        custFields = CustomFields(g_TableNameLine)

        For Each dr As Object In custFields.Rows
            If Trim(custom) = "" Then
                custom = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                custom = custom & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If

        Next

        ' Four query shapes follow: a Service or other document type, each for unsaved or saved
        ' lines. Service lines take their name from the OACT account whose acctCode equals itemcd,
        ' and report a fixed UgpEntry of '-1', item group 0 and manageItemBy 'NONE'. The other
        ' types read the name, unit group, item group and manageItemBy from the Item master
        ' through a left join, so an item code with no master row gives null names.
        If cboDocType.SelectedValue = "Service" Then
            ' A missing session value also compares equal to the empty string under late-bound
            ' comparison, so a fresh page lands here. Unsaved lines are rows whose transno and
            ' lnstatus are both empty, limited to the session's branch and user.
            If Session("transNo") = "" Then
                ' In every variant lineTotal is lineTotalLocal when the line currency is 'PHP' and
                ' lineTotalForeign otherwise. MySQL FORMAT returns it as text with two decimals
                ' and thousands separators, and the totals below parse that text back with CDbl.
                sql = "select IFNULL(p.serNo, '') AS serNo, " & _
                      "       IFNULL(p.itemcd, '') AS itemcd, " & _
                      "       IFNULL((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                      "       IFNULL(p.itemnm, '') as itemnm, " & _
                      "       IFNULL(p.qty, 1) AS qty, " & _
                      "       IFNULL(p.openQty, '0') as openQty, " & _
                      "       IFNULL(p.UoMCode,'0') as UoMCode, " & _
                      "       '-1' as UgpEntry, " & _
                      "       0 as itmsgrpcod, " & custom & _
                      "       format(IFNULL(p.exchangeRate,1),2) as exchangeRate, " & _
                      "       format(IFNULL(p.unitPrice,0),2) as uprice, " & _
                      "       0 as bomID," & _
                      "      IFNULL(p.bomClass,'') as bomClass," & _
                      "      IFNULL(p.wTax,'N') as wTax," & _
                      "      IFNULL(p.vatinc,'N') as vatinc," & _
                      "      IFNULL(p.discount,0) as discount, " & _
                      "       'NONE' as manageItemBy, " & _
                      "       IFNULL(p.discountamount,0) as discountamount, " & _
                      "       IFNULL(p.inventoryUoM, '') AS inventoryUoM, " & _
                      "       IFNULL(p.ItemsPerUnit, 1) AS ItemsPerUnit, " & _
                      "       IFNULL(p.taxCode, '') AS taxCode, " & _
                      "       IFNULL(p.taxAmount, 0) AS taxAmount, " & _
                      "       format((IFNULL((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                      "       IFNULL(p.lineCurrency, 'PHP') AS lineCurrency, " & _
                      "       IFNULL(p.currencyCode, 'PHP') AS currencyCode," & _
                      "       IFNULL(p.wrhse, '0') AS wrhse, " & _
                      "      IFNULL(p.invlID, '') as id," & _
                      "      IFNULL(p.basedLineID, 0) as basedLineID," & _
                      "      IFNULL(ocrCode,'') as ocrCode, " & _
                      "      IFNULL(ocrCode2, '') as ocrCode2, " & _
                      "      IFNULL(ocrCode3,'') as ocrCode3," & _
                      "      IFNULL(ocrCode4,'') as ocrCode4," & _
                      "      IFNULL(ocrCode5,'') as ocrCode5," & _
                      "      IFNULL(U_ADetail,'') as U_ADetail," & _
                      "      IFNULL(p.WarrntTmpl,'') as WarrntTmpl " & _
                      "From invoicel p where p.transno=''" & _
                      "       and p.lnstatus=''" & _
                      "       and p.brcode='" & Session("brcode") & "' " & _
                      "       and p.usercd='" & Session("usercd") & "' " & _
                      "Order by p.dtAdded,p.invlID  "
            Else
                ' Saved lines are picked by transno alone, with no branch or user filter. The Item
                ' join here contributes no columns.
                sql = "select p.serNo, " & _
                      "       p.itemcd, " & _
                      "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                      "       ifnull(p.itemnm,'') as itemnm, " & _
                      "       IFNULL(p.qty, 1) AS qty," & _
                      "       IFNULL(p.openQty, 1) AS openQty," & _
                      "       ifnull(p.UoMCode,'') as UoMCode," & _
                      "       '-1' as UgpEntry," & _
                      "       0 as itmsgrpcod, " & _
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " & custom & _
                      "       0 as bomID," & _
                      "      ifnull(p.bomClass,'') as bomClass," & _
                      "      ifnull(p.wTax,'N') as wTax," & _
                      "      ifnull(p.vatinc,'N') as vatinc," & _
                      "      ifnull(p.discount,0) as discount," & _
                      "      ifnull(p.discountamount,0) as discountamount," & _
                      "      'NONE' as manageItemBy," & _
                      "      p.inventoryUoM," & _
                      "      p.ItemsPerUnit," & _
                      "      p.taxCode," & _
                      "      p.taxAmount," & _
                      "      format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                      "      p.lineCurrency," & _
                      "      p.currencyCode," & _
                      "      p.wrhse," & _
                      "      p.invlID as id," & _
                      "      ifnull(p.basedLineID,0) as basedLineID," & _
                      "      ifnull(ocrCode,'') as ocrCode," & _
                      "      ifnull(ocrCode2, '') as ocrCode2," & _
                      "      ifnull(ocrCode3,'') as ocrCode3," & _
                      "      ifnull(ocrCode4,'') as ocrCode4," & _
                      "      ifnull(ocrCode5,'') as ocrCode5," & _
                      "      ifnull(U_ADetail,'') as U_ADetail," & _
                      "      ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                      "From invoicel p left join item i on p.itemcd=i.itmcode" & _
                      " where p.transno='" & Session("transNo") & "' " & _
                      "       /*and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           )*/ " & _
                      "Order by p.dtAdded,p.invlID  "
            End If
        Else
            If Session("transNo") = "" Then
                ' Non-service unsaved lines default UgpEntry to '-1' and manageItemBy to 'NONE'
                ' when the item has no master row. Within each variant the position of the custom
                ' fragment varies, but it always sits between two complete select items.
                sql = "select p.serNo, " & _
                      "       p.itemcd, " & _
                      "       i.itmnme as name, " & _
                      "       i.itmnme as itemnm, " & _
                      "       IFNULL(p.qty, 1) AS qty, " & _
                      "       IFNULL(p.openQty, 1) as openQty," & _
                      "       ifnull(p.UoMCode,'') as UoMCode," & _
                      "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & custom & _
                      "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                      "       /*ifnull(p.bomID,'0')*/0 as bomID," & _
                      "      ifnull(p.bomClass,'') as bomClass," & _
                      "      ifnull(p.wTax,'N') as wTax," & _
                      "      ifnull(p.vatinc,'N') as vatinc," & _
                      "      ifnull(p.discount,0) as discount," & _
                      "      ifnull(p.discountamount,0) as discountamount," & _
                      "      ifnull(i.manageItemBy,'NONE') as manageItemBy," & _
                      "      p.inventoryUoM," & _
                      "      p.ItemsPerUnit," & _
                      "      p.taxCode," & _
                      "      p.taxAmount," & _
                      "      format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                      "      p.lineCurrency," & _
                      "      p.currencyCode," & _
                      "      p.wrhse," & _
                      "      p.invlID as id," & _
                      "      ifnull(p.basedLineID,0) as basedLineID," & _
                      "      ifnull(ocrCode,'') as ocrCode," & _
                      "      ifnull(ocrCode2, '') as ocrCode2," & _
                      "      ifnull(ocrCode3,'') as ocrCode3," & _
                      "      ifnull(ocrCode4,'') as ocrCode4," & _
                      "      ifnull(ocrCode5,'') as ocrCode5," & _
                      "      ifnull(U_ADetail,'') as U_ADetail," & _
                      "      ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                      "From invoicel p Left Join Item I on p.itemcd = I.itmcode" & _
                      " where p.transno=''" & _
                      "       and p.lnstatus=''" & _
                      "       and p.brcode='" & Session("brcode") & "'" & _
                      "       and p.usercd='" & Session("usercd") & "' " & _
                      "       /*and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           )*/ " & _
                      "Order by p.dtAdded,p.invlID  "
            Else
                sql = "select p.serNo, " & _
                      "       p.itemcd, " & _
                      "       i.itmnme as name, " & _
                      "       i.itmnme as itemnm, " & _
                      "       IFNULL(p.qty, 1) AS qty, " & _
                      "       IFNULL(p.openQty, 1) AS openQty, " & _
                      "       ifnull(p.UoMCode,'') as UoMCode," & _
                      "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                      "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                      "       0 as bomid," & _
                      "      ifnull(p.bomClass,'') as bomClass," & _
                      "      ifnull(p.wTax,'N') as wTax," & _
                      "      ifnull(p.vatinc,'N') as vatinc, " & custom & _
                      "      ifnull(p.discount,0) as discount," & _
                      "      ifnull(p.discountamount,0) as discountamount," & _
                      "      ifnull(i.manageItemBy,'NONE') as manageItemBy," & _
                      "      p.inventoryUoM," & _
                      "      p.ItemsPerUnit," & _
                      "      p.taxCode," & _
                      "      p.taxAmount," & _
                      "      format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                      "      p.lineCurrency," & _
                      "      p.currencyCode," & _
                      "      p.wrhse," & _
                      "      p.invlID as id," & _
                      "      ifnull(p.basedLineID,0) as basedLineID," & _
                      "      ifnull(ocrCode,'') as ocrCode," & _
                      "      ifnull(ocrCode2, '') as ocrCode2," & _
                      "      ifnull(ocrCode3,'') as ocrCode3," & _
                      "      ifnull(ocrCode4,'') as ocrCode4," & _
                      "      ifnull(ocrCode5,'') as ocrCode5," & _
                      "      ifnull(U_ADetail,'') as U_ADetail," & _
                      "      ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                      "From invoicel p Left Join Item I on p.itemcd = I.itmcode" & _
                      " where p.transno='" & Session("transNo") & "' " & _
                      "       /*and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           )*/ " & _
                      "Order by p.dtAdded,p.invlID  "

            End If

        End If

        ' Any query or binding error shows a popup and returns at once. Column visibility, the
        ' session tax rate and every total field then keep their earlier values.
        Try
            dtItems = bp.GetSQLQuery(sql, Session("dbName"))
            If sortExpression IsNot Nothing Then
                Dim dv As DataView = dtItems.AsDataView
                ' Every sorted call flips SortDirection: ASC becomes DESC, and any other value,
                ' including the first, becomes ASC. Repeated calls with a sort expression
                ' therefore alternate the order. The sort applies to the bound DataView only; the
                ' totals below run their own query in database order.
                SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
                dv.Sort = sortExpression & " " & SortDirection
                gvList.DataSource = dv
            Else
                gvList.DataSource = dtItems
            End If
            gvList.DataBind()

            ' When there are lines, the warehouse and default VAT-inclusive combos follow the
            ' first bound row. cboWarehouse is set again further down, from the last row of the
            ' totals query.
            If dtItems.Rows.Count > 0 Then
                cboWarehouse.SelectedValue = dtItems.Rows(0)("wrhse").ToString
                cboDefVatInc.SelectedValue = dtItems.Rows(0)("vatinc").ToString
            End If

        Catch ex As Exception
            ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            Exit Sub
        End Try

        ' Column 17 and btnAddItem show only while the invoice is unsaved. Once Session("transNo")
        ' holds a number, both are hidden.
        If Session("transNo") = "" Then
            gvList.Columns(17).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(17).Visible = False
            btnAddItem.Visible = False
        End If

        ' Service invoices show columns 3 and 4 and hide 5 to 9, 13, 20, 23 and 24; other types do
        ' the reverse. Column 16 is hidden in both cases.
        If cboDocType.SelectedValue = "Service" Then
            gvList.Columns(3).Visible = True
            gvList.Columns(4).Visible = True
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False
            gvList.Columns(9).Visible = False
            gvList.Columns(13).Visible = False
            gvList.Columns(16).Visible = False
            gvList.Columns(20).Visible = False
            gvList.Columns(23).Visible = False
            gvList.Columns(24).Visible = False
        Else
            gvList.Columns(3).Visible = False
            gvList.Columns(4).Visible = False
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = True
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = True
            gvList.Columns(9).Visible = True
            gvList.Columns(13).Visible = True
            gvList.Columns(16).Visible = False
            gvList.Columns(20).Visible = True
            gvList.Columns(23).Visible = True
            gvList.Columns(24).Visible = True
        End If

        ' This second query reads the same lines again for the totals, with raw qty, the
        ' withholding tax amount and the exchange rate at six decimals. It joins Item whatever the
        ' document type, which matters only for the name column, and the totals do not use it.
        Dim dt As DataTable = New DataTable
        If Session("transNo") = "" Then
            sql = "select p.serNo, " & _
                  "       p.itemcd, " & _
                  "       i.itmnme as itemnm," & _
                  "       p.qty," & _
                  "       p.qty as openQty," & _
                  "       ifnull(p.UoMCode,'') as UoMCode," & _
                  "       format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                  "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                  "       /*ifnull(p.bomID,'0')*/0 as bomID," & _
                  "       ifnull(p.bomClass,'') as bomClass," & _
                  "       p.discount," & _
                  "       p.discountamount," & _
                  "       p.inventoryUoM, " & custom & _
                  "       p.ItemsPerUnit," & _
                  "       p.taxCode," & _
                  "       ifnull(p.taxAmount,0) as taxAmount," & _
                  "       ifnull(p.wtaxAmount,0) as wtaxAmount," & _
                  "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                  "       p.lineCurrency," & _
                  "       p.currencyCode," & _
                  "      ifnull(p.wTax,'N') as wTax," & _
                  "      ifnull(p.vatinc,'N') as vatinc," & _
                  "      p.wrhse," & _
                  "      p.invlID as id," & _
                  "      p.ocrCode," & _
                  "      p.ocrCode2," & _
                  "      p.ocrCode3," & _
                  "       ifnull(U_ADetail,'') as U_ADetail," & _
                  "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                  "From invoicel p Left Join Item I on p.itemcd = I.itmcode" & _
                  " where p.transno=''" & _
                  "       and p.lnstatus=''" & _
                  "       and p.brcode='" & Session("brcode") & "'" & _
                  "       and p.usercd='" & Session("usercd") & "' " & _
                  "       /*and ( " & _
                  "                (ifnull(p.bomID,'0') = 0) " & _
                  "                or " & _
                  "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                  "           )*/ " & _
                  "Order by p.dtAdded,p.invlID "
        Else
            sql = "select p.serNo, " & _
                  "       p.itemcd, " & _
                  "       i.itmnme as itemnm," & _
                  "       p.qty," & _
                  "       p.qty as openQty," & _
                  "       ifnull(p.UoMCode,'') as UoMCode," & _
                  "       format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                  "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                  "       /*ifnull(p.bomID,'0')*/0 as bomID," & _
                  "       ifnull(p.bomClass,'') as bomClass, " & custom & _
                  "       p.discount," & _
                  "       p.discountamount," & _
                  "       p.inventoryUoM," & _
                  "       p.ItemsPerUnit," & _
                  "       p.taxCode," & _
                  "       ifnull(p.taxAmount,0) as taxAmount," & _
                  "       ifnull(p.wtaxAmount,0) as wtaxAmount," & _
                  "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," & _
                  "       p.lineCurrency," & _
                  "       p.currencyCode," & _
                  "      ifnull(p.wTax,'N') as wTax," & _
                  "      ifnull(p.vatinc,'N') as vatinc," & _
                  "      p.wrhse," & _
                  "      p.invlID as id," & _
                  "      p.ocrCode," & _
                  "      p.ocrCode2," & _
                  "      p.ocrCode3," & _
                  "       ifnull(U_ADetail,'') as U_ADetail," & _
                  "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                  "From invoicel p Left Join Item I on p.itemcd = I.itmcode" & _
                  " where p.transno='" & Session("transNo") & "' " & _
                  "       /*and ( " & _
                  "                (ifnull(p.bomID,'0') = 0) " & _
                  "                or " & _
                  "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                  "           )*/ " & _
                  "Order by p.dtAdded,p.invlID "
        End If

        dt = bp.GetSQLQuery(sql, Session("dbName"))

        ' The session tax rate comes only from the taxgroup row matching the first line's tax
        ' code. An unknown code stores 0, and with no lines Session("taxrate") keeps whatever it
        ' held before. dtItems can be reused here because gvList is already bound.
        If dt.Rows.Count > 0 Then
            sql = "select rate from taxgroup where code='" & dt.Rows(0)("taxcode") & "'"
            dtItems = bp.GetSQLQuery(sql, Session("dbName"))

            If dtItems.Rows.Count > 0 Then
                Session("taxrate") = dtItems.Rows(0)("rate").ToString
            Else
                Session("taxrate") = 0
            End If
        End If

        ' All totals are Double sums that start at zero, so an invoice with no lines shows zeros
        ' in every total field.
        Dim TotalGross As Double = 0
        Dim TotalTax As Double = 0
        Dim TotalNet As Double = 0
        Dim wTaxGross As Double = 0
        Dim wTaxNet As Double = 0
        Dim zWarehouse As String = "0"

        ' txtExchangeRate is overwritten on each row, so it ends up with the last line's rate at
        ' six decimals. TotalGross adds every lineTotal, whether or not VAT is included, and
        ' TotalTax adds every taxAmount.
        For Each dr As Object In dt.Rows
            TotalTax += CDbl(dr("taxAmount"))
            txtExchangeRate.Text = FormatNumber(CDbl(dr("exchangeRate")), 6)
            If dr("vatinc") = "N" Then
                TotalGross += CDbl(dr("lineTotal"))
            Else
                TotalGross += CDbl(dr("lineTotal"))
            End If
            txtExchangeRate.Text = FormatNumber(CDbl(dr("exchangeRate")), 6)
            ' Only lines flagged wTax 'Y' count toward withholding, on a base of uprice*qty less
            ' the percent discount. For example, uprice 100, qty 2 and discount 10 give
            ' 200-20=180. A VAT-inclusive line with taxAmount 19.29 adds 180 to gross and 160.71
            ' to net. A VAT-exclusive line with taxAmount 21.60 adds 201.60 to gross and 180 to
            ' net.
            If dr("wTax") = "Y" Then
                If dr("vatinc") = "Y" Then
                    wTaxGross += (CDbl(dr("uprice")) * CDbl(dr("qty")) - ((CDbl(dr("uprice")) * CDbl(dr("qty"))) * (CDbl(dr("discount")) / 100)))
                    wTaxNet += (CDbl(dr("uprice")) * CDbl(dr("qty")) - ((CDbl(dr("uprice")) * CDbl(dr("qty"))) * (CDbl(dr("discount")) / 100))) - CDbl(dr("taxAmount"))
                Else
                    wTaxGross += ((CDbl(dr("uprice")) * CDbl(dr("qty")) - ((CDbl(dr("uprice")) * CDbl(dr("qty"))) * (CDbl(dr("discount")) / 100))) + CDbl(dr("taxAmount")))
                    wTaxNet += (CDbl(dr("uprice")) * CDbl(dr("qty")) - ((CDbl(dr("uprice")) * CDbl(dr("qty"))) * (CDbl(dr("discount")) / 100)))
                End If
            End If

            ' The warehouse kept is the last line's; with no lines it stays "0".
            zWarehouse = dr("wrhse")

        Next

        cboWarehouse.SelectedValue = zWarehouse
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' Once any line exists the document type is locked. Nothing in this method enables it
        ' again.
        If dt.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        ' The withholding-liable amounts are written before PopulateWithHoldingTax runs. The gross
        ' and tax fields are then filled before ComputeTotalPaymentDue, which is called last.
        txtWTaxLiableGross.Text = wTaxGross
        txtWTaxLiableNet.Text = wTaxNet

        PopulateWithHoldingTax()

        txtTotalBeforeDiscount.Text = TotalGross

        ' txtTax receives TotalTax whichever currency is selected, an empty selection included.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = TotalTax
        ElseIf cboCurrency.SelectedValue <> "PHP" Then
            txtTax.Text = TotalTax
        Else
            txtTax.Text = TotalTax
        End If
        ' The text boxes are converted implicitly, so the field ends as the gross net of tax. For
        ' example, lines totalling 1120 with tax 120 leave 1000 as the total before discount.
        txtTotalBeforeDiscount.Text = txtTotalBeforeDiscount.Text - txtTax.Text

        ComputeTotalPaymentDue()

    End Sub

End Class
