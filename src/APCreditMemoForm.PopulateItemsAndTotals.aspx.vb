' Loads the line items of an accounts-payable credit memo into the grid and fills in the header
' totals. PopulateItems picks one of four SELECT statements on apcreditmemol, depending on the
' document type (Service or not) and on whether Session("transNo") is empty (unsaved lines of the
' current branch and user) or set (a saved document). It binds the result to gvList, takes
' warehouse and VAT-inclusive defaults from the first row, and switches columns and the add button
' on or off. It then runs a second query over the same lines to sum line totals, tax and
' withholding tax, writes these into text boxes, and calls ComputeTotalPaymentDue, which
' normalizes those boxes and derives the amount due. Session values pass through EscapeSql before
' being spliced into the SQL text, and custom line fields are appended as extra columns to each
' select.
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System
Imports MySql.Data.MySqlClient
Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

#Region "Functions"

#Region "PopulateItems"

    ''' <summary>
    ''' Rebuilds the grid and the totals from the database on each call, so it must run again after
    ''' any line is added, changed or removed. Its results depend on cboDocType, cboCurrency and the
    ''' Session keys transNo, brcode, usercd and dbName being set beforehand.
    ''' </summary>
    Sub PopulateItems()

        Dim dt As New Data.DataTable
        Dim db As New BasePage
        Dim strSelect As String = ""
        Dim aliasID As String = ""

        'get custom fields
        Dim dtA0 As New Data.DataTable
        ' Each row of the returned table must carry an aliasID column; every alias becomes one
        ' U_-prefixed column in all the selects below.
        dtA0 = CustomFields(g_TableNameLine)

        ' Builds a column-list fragment, e.g. aliases A and B give "ifnull(U_A,'') as
        ' U_A,ifnull(U_B,'') as U_B,". The trailing comma is needed because the fragment is
        ' spliced between other columns; with no custom fields the fragment is empty and only
        ' spaces are inserted.
        For Each r In dtA0.Rows
            If Trim(aliasID) = "" Then
                aliasID = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                aliasID = aliasID & "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next

        ' Service lines do not join the Item table, so the item-group, UoM-group and
        ' serial-management columns are returned as fixed constants ('-1', 0, 'None', 0). This
        ' keeps the grid's column set the same as in the item branch.
        If (cboDocType.SelectedValue = "Service") Then

            ' A missing session value compares equal to "" in VB, so it also takes the
            ' new-document path. New lines have no transno yet and are told apart only by an empty
            ' lnstatus plus the current branch and user, and openQty simply mirrors qty. In both
            ' branches the bomID/bomClass filter keeps lines that are not part of a bill of
            ' materials, or that are its 'FG' line, so component rows never reach the grid; AND
            ' binds tighter than OR there, so the second test reads (bomID <> 0 and bomClass =
            ' 'FG').
            If Session("transNo") = "" Then
                'For New Document
                strSelect = "select p.serNo," & _
                                "       p.itemcd," & _
                                "       p.itemnm," & _
                                "       p.qty," & _
                                "       p.qty as openQty," & _
                                "       ifnull(p.UoMCode,'') as UoMCode," & _
                                "       '-1' as UgpEntry," & _
                                "       0 as itmsgrpcod," & _
                                "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                                "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                                "       ifnull(p.bomID,'0') as bomID," & _
                                "       ifnull(p.bomClass,'') as bomClass," & _
                                "       ifnull(p.wTax,'N') as wTax," & _
                                "       ifnull(p.vatinc,'N') as vatinc," & _
                                "       ifnull(p.discount,'0') as discount," & _
                                "       p.inventoryUoM," & _
                                "       p.ItemsPerUnit," & _
                                "       p.taxCode, " & _
                                 " " & aliasID & " " & _
                                "       p.taxAmount," & _
                                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                                "       else p.lineTotalForeign end),0)),2) as lineTotal," & _
                                "       p.lineCurrency," & _
                                "       p.currencyCode," & _
                                "       p.wrhse," & _
                                "       p.ID as id," & _
                                "       'None' as manageItemBy," & _
                                "       0 as noOfSerial," & _
                                "       ifnull(ocrCode,'') as ocrCode," & _
                                "       ifnull(ocrCode2, '') as ocrCode2," & _
                                "       ifnull(ocrCode3,'') as ocrCode3," & _
                                "       ifnull(ocrCode4,'') as ocrCode4," & _
                                "       ifnull(ocrCode5,'') as ocrCode5," & _
                                "        ifnull(discountamount, 0) AS discountamount " & _
                                "From apcreditmemol p where p.transno=''" & _
                                "       and p.lnstatus=''" & _
                                "       and p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
                                "       and p.usercd='" & EscapeSql(Session("usercd")) & "' " & _
                                "       and ( " & _
                                "                (ifnull(p.bomID,'0') = 0) " & _
                                "                or " & _
                                "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                                "           ) " & _
                                "Order by p.dtAdded desc "

            Else
                'For Update Document
                strSelect = "select p.serNo," & _
                               "       p.itemcd," & _
                               "       p.itemnm," & _
                               "       p.qty," & _
                               "       p.openQty," & _
                               "       ifnull(p.UoMCode,'') as UoMCode," & _
                               "       '-1' as UgpEntry," & _
                               "       0 as itmsgrpcod," & _
                               "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                               "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                               "       ifnull(p.bomID,'0') as bomID," & _
                               "       ifnull(p.bomClass,'') as bomClass," & _
                               "       ifnull(p.wTax,'N') as wTax," & _
                               "       ifnull(p.vatinc,'N') as vatinc," & _
                               "       ifnull(p.discount,'0') as discount," & _
                               "       p.inventoryUoM, " & _
                               " " & aliasID & " " & _
                               "       p.ItemsPerUnit," & _
                               "       p.taxCode," & _
                               "       p.taxAmount," & _
                               "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                               "       else p.lineTotalForeign end),0)),2) as lineTotal," & _
                               "       p.lineCurrency," & _
                               "       p.currencyCode," & _
                               "       p.wrhse," & _
                               "       p.ID as id," & _
                               "       'None' as manageItemBy," & _
                               "       0 as noOfSerial," & _
                               "       ifnull(ocrCode,'') as ocrCode," & _
                               "       ifnull(ocrCode2, '') as ocrCode2," & _
                               "       ifnull(ocrCode3,'') as ocrCode3," & _
                               "       ifnull(ocrCode4,'') as ocrCode4," & _
                               "       ifnull(ocrCode5,'') as ocrCode5," & _
                               "        ifnull(discountamount, 0) AS discountamount " & _
                               "From apcreditmemol p where p.transno='" & EscapeSql(Session("transNo")) & "' " & _
                               "       and ( " & _
                               "                (ifnull(p.bomID,'0') = 0) " & _
                               "                or " & _
                               "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                               "           ) " & _
                               "Order by p.dtAdded desc "

            End If

        Else

            ' Item-type documents left join Item, so a line whose item code has no Item row still
            ' appears, with the ifnull defaults. noOfSerial is 0 for items managed by 'None'.
            ' Otherwise it sums the qty of active serialtrans rows from module 'APCM' for the same
            ' item, transNo and user. In this new-document branch transNo is empty, so only serial
            ' rows not yet tied to a saved document are counted.
            If Session("transNo") = "" Then

                strSelect = "select p.serNo," & _
                               "       p.itemcd," & _
                               "       p.itemnm," & _
                               "       p.qty," & _
                               "       p.qty as openQty," & _
                               "       ifnull(p.UoMCode,'') as UoMCode," & _
                               "       ifnull(i.UgpEntry,'-1') as UgpEntry," & _
                               "       ifNull(i.itmsgrpcod,0) as itmsgrpcod," & _
                               "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                               "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                               "       ifnull(p.bomID,'0') as bomID," & _
                               "       ifnull(p.bomClass,'') as bomClass," & _
                               "       ifnull(p.wTax,'N') as wTax," & _
                               "       ifnull(p.vatinc,'N') as vatinc," & _
                               "       p.discount," & _
                               "       p.inventoryUoM," & _
                               "       p.ItemsPerUnit, " & _
                               " " & aliasID & " " & _
                               "       p.taxCode," & _
                               "       p.taxAmount," & _
                               "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                               "           else p.lineTotalForeign end),0)),2) as lineTotal," & _
                               "       p.lineCurrency," & _
                               "       p.currencyCode," & _
                                "       p.wrhse," & _
                               "       p.ID as id," & _
                               "       Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                               "       (Case Ifnull(i.manageItemBy,'None') " & _
                               "           When 'None' then 0 " & _
                               "           Else Ifnull(( " & _
                               "                       Select sum(qty)  " & _
                               "                        From serialtrans  " & _
                               "                         where itemcode = p.itemcd " & _
                               "                               and isActive = '1' " & _
                               "                               and fromModule = 'APCM' " & _
                               "                               and transNo = '" & EscapeSql(Trim(Session("transNo"))) & "' " & _
                               "                               and addedByUser = '" & EscapeSql(Trim(Session("usercd"))) & "'" & _
                               "                      ),0) " & _
                               "       End) as noOfSerial," & _
                               "       ifnull(ocrCode,'') as ocrCode," & _
                               "       ifnull(ocrCode2, '') as ocrCode2," & _
                               "       ifnull(ocrCode3,'') as ocrCode3," & _
                               "       ifnull(ocrCode4,'') as ocrCode4," & _
                               "       ifnull(ocrCode5,'') as ocrCode5," & _
                               "        ifnull(discountamount, 0) AS discountamount " & _
                               "From apcreditmemol p " & _
                               "Left Join Item I on p.itemcd = I.itmcode  where p.transno=''" & _
                               "       and p.lnstatus=''" & _
                               "       and p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
                               "       and p.usercd='" & EscapeSql(Session("usercd")) & "' " & _
                               "       and ( " & _
                               "                (ifnull(p.bomID,'0') = 0) " & _
                               "                or " & _
                               "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                               "           ) " & _
                               "Order by p.dtAdded desc "
            Else

                ' Saved document: lines are selected by transno alone, with no branch, user or
                ' lnstatus filter, and openQty comes from its stored column rather than from qty.
                strSelect = "select p.serNo," & _
                               "       p.itemcd," & _
                               "       p.itemnm," & _
                               "       p.qty," & _
                               "       p.openQty," & _
                               "       ifnull(p.UoMCode,'') as UoMCode," & _
                               "       ifnull(i.UgpEntry,'-1') as UgpEntry," & _
                               "       ifNull(i.itmsgrpcod,0) as itmsgrpcod," & _
                               "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                               "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                               "       ifnull(p.bomID,'0') as bomID," & _
                               "       ifnull(p.bomClass,'') as bomClass," & _
                               "       ifnull(p.wTax,'N') as wTax," & _
                               "       ifnull(p.vatinc,'N') as vatinc," & _
                               "       p.discount," & _
                               "       p.inventoryUoM," & _
                               "       p.ItemsPerUnit, " & _
                               " " & aliasID & " " & _
                               "       p.taxCode," & _
                               "       p.taxAmount," & _
                               "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                               "           else p.lineTotalForeign end),0)),2) as lineTotal," & _
                               "       p.lineCurrency," & _
                               "       p.currencyCode," & _
                                "       p.wrhse," & _
                               "       p.ID as id," & _
                               "       Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                               "       (Case Ifnull(i.manageItemBy,'None') " & _
                               "           When 'None' then 0 " & _
                               "           Else Ifnull(( " & _
                               "                       Select sum(qty)  " & _
                               "                        From serialtrans  " & _
                               "                         where itemcode = p.itemcd " & _
                               "                               and isActive = '1' " & _
                               "                               and fromModule = 'APCM' " & _
                               "                               and transNo = '" & EscapeSql(Trim(Session("transNo"))) & "' " & _
                               "                               and addedByUser = '" & EscapeSql(Trim(Session("usercd"))) & "'" & _
                               "                      ),0) " & _
                               "       End) as noOfSerial," & _
                               "       ifnull(ocrCode,'') as ocrCode," & _
                               "       ifnull(ocrCode2, '') as ocrCode2," & _
                               "       ifnull(ocrCode3,'') as ocrCode3," & _
                               "       ifnull(ocrCode4,'') as ocrCode4," & _
                               "       ifnull(ocrCode5,'') as ocrCode5," & _
                               "        ifnull(discountamount, 0) AS discountamount " & _
                               "From apcreditmemol p " & _
                               "Left Join Item I on p.itemcd = I.itmcode  where p.transno='" & EscapeSql(Session("transNo")) & "' " & _
                               "       and ( " & _
                               "                (ifnull(p.bomID,'0') = 0) " & _
                               "                or " & _
                               "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                               "           ) " & _
                               "Order by p.dtAdded desc "


            End If

        End If

        ' Runs against the database named in Session("dbName"); the same database serves the
        ' totals query below.
        dt = db.GetSQLQuery(strSelect, Session("dbName"))

        ' The grid shows the first query's columns. The totals are computed from a separate query
        ' further down, not from this table.
        gvList.DataSource = dt
        gvList.DataBind()

        ' set value of warehouse and vatinc based on the 1st row of grid view
        If dt.Rows.Count > 0 Then
            ' Rows are ordered by dtAdded descending, so these defaults come from the most
            ' recently added line.
            cboWarehouse.SelectedValue = dt.Rows(0).Item("wrhse").ToString
            cboDefVatInc.SelectedValue = dt.Rows(0).Item("vatinc").ToString
        End If

        If Session("transNo") = "" Then
            ' Column 13 and the add button are shown only while a new document is being drafted; a
            ' saved document's lines are displayed without them.
            gvList.Columns(13).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(13).Visible = False
            btnAddItem.Visible = False
        End If

        ' Visibility is set in both directions, so a later call after the document type changes
        ' restores or hides the columns to match the type.
        If cboDocType.SelectedValue = "Service" Then
            gvList.Columns(3).Visible = False 'qty
            gvList.Columns(4).Visible = False 'open qty
            gvList.Columns(5).Visible = False 'uom
            gvList.Columns(6).Visible = False 'warehouse
            gvList.Columns(9).Visible = False 'vatinc
            gvList.Columns(12).Visible = False 'bomclass
            gvList.Columns(16).Visible = False 'freight
        Else
            gvList.Columns(3).Visible = True 'qty
            gvList.Columns(4).Visible = True 'open qty
            gvList.Columns(5).Visible = True 'uom
            gvList.Columns(6).Visible = True 'warehouse
            gvList.Columns(9).Visible = True 'vatinc
            gvList.Columns(12).Visible = True 'bomclass
            gvList.Columns(16).Visible = True 'freight
        End If

        ' This second query returns the same set of lines as the grid query, because it uses the
        ' same transno/branch/user/BOM filter. It also adds wtaxAmount and gives exchangeRate six
        ' decimals instead of two. It always joins Item, whatever the document type.
        Dim dtItem As New Data.DataTable

        If Session("transNo") = "" Then

            strSelect = "select p.serNo," & _
                            "       p.itemcd," & _
                            "       p.itemnm," & _
                            "       p.qty," & _
                            "       p.qty as openQty," & _
                            "       ifnull(p.UoMCode,'') as UoMCode," & _
                            "       format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                            "       ifnull(p.bomID,'0') as bomID," & _
                            "       ifnull(p.bomClass,'') as bomClass," & _
                            "       ifnull(p.vatinc,'N') as vatinc," & _
                            "       p.discount," & _
                            "       p.inventoryUoM," & _
                            "       p.ItemsPerUnit," & _
                            "       p.taxCode," & _
                            "       p.taxAmount, " & _
                             " " & aliasID & " " & _
                            "       ifnull(p.wtaxAmount,0) as wtaxAmount," & _
                            "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                            "       else p.lineTotalForeign end),0)),2) as lineTotal," & _
                            "       p.lineCurrency," & _
                            "       p.currencyCode," & _
                             "       p.wrhse," & _
                            "       p.ID as id " & _
                            "From apcreditmemol p " & _
                            "Left Join Item I on p.itemcd = I.itmcode  where p.transno=''" & _
                            "       and p.lnstatus=''" & _
                            "       and p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
                            "       and p.usercd='" & EscapeSql(Session("usercd")) & "' " & _
                            "       and ( " & _
                            "                (ifnull(p.bomID,'0') = 0) " & _
                            "                or " & _
                            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                            "           ) " & _
                            "Order by p.dtAdded desc "

        Else

            ' Unlike the grid query for saved documents, openQty here is taken from qty; it is not
            ' used in the totals.
            strSelect = "select p.serNo," & _
                            "       p.itemcd," & _
                            "       p.itemnm," & _
                            "       p.qty," & _
                            "       p.qty as openQty," & _
                            "       ifnull(p.UoMCode,'') as UoMCode," & _
                            "       format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice," & _
                            "       ifnull(p.bomID,'0') as bomID," & _
                            "       ifnull(p.bomClass,'') as bomClass," & _
                            "       ifnull(p.vatinc,'N') as vatinc," & _
                            "       p.discount," & _
                            "       p.inventoryUoM, " & _
                            " " & aliasID & " " & _
                            "       p.ItemsPerUnit," & _
                            "       p.taxCode," & _
                            "       p.taxAmount," & _
                            "       ifnull(p.wtaxAmount,0) as wtaxAmount," & _
                            "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                            "       else p.lineTotalForeign end),0)),2) as lineTotal," & _
                            "       p.lineCurrency," & _
                            "       p.currencyCode," & _
                             "       p.wrhse," & _
                            "       p.ID as id " & _
                            "From apcreditmemol p " & _
                            "Left Join Item I on p.itemcd = I.itmcode  where p.transno='" & EscapeSql(Session("transNo")) & "' " & _
                            "       and ( " & _
                            "                (ifnull(p.bomID,'0') = 0) " & _
                            "                or " & _
                            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                            "           ) " & _
                            "Order by p.dtAdded desc "

        End If

        ' Only taxAmount, exchangeRate, vatinc, lineTotal and wtaxAmount of these rows are read
        ' below.
        dtItem = db.GetSQLQuery(strSelect, Session("dbName"))

        ' Running totals in the line currency; conversion of tax amounts happens after the loop.
        Dim LineTotal As Double = 0
        Dim TaxTotal As Double = 0
        Dim wTaxTotal As Double = 0

        ' MySQL format() returns text with grouping commas (e.g. '1,234.50'), which CDbl reads as
        ' 1234.5 under a culture that uses the comma as group separator.
        For Each r In dtItem.Rows
            TaxTotal += CDbl(r("taxAmount"))
            ' computed fix exchange rate, set it from table apcreditmemol field exchangeRate
            txtExchangeRate.Text = FormatNumber(CDbl(r("exchangeRate")), 6)

            ' VAT-inclusive lines carry tax inside lineTotal, so it is removed to get the net
            ' amount. For example, lineTotal 1,120.00 with taxAmount 120 adds 1000, while a 'N'
            ' line with lineTotal 1000 adds 1000 unchanged.
            If r("vatinc") = "Y" Then
                LineTotal += (CDbl(r("lineTotal")) - CDbl(r("taxAmount")))
            Else
                LineTotal += CDbl(r("lineTotal"))
            End If

            ' wtaxAmount was wrapped in ifnull in the query, so a line without withholding tax
            ' adds 0.
            wTaxTotal += CDbl(r("wtaxAmount"))

        Next

        ' Shows the header currency beside the totals; an empty selection leaves this box empty.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' disabled document type if grid view has existing records
        If dt.Rows.Count > 0 Then
            ' Once lines exist the document type is locked, because the select statements and
            ' visible columns differ between Service and item documents.
            cboDocType.Enabled = False
        End If

        ' Stored unformatted; ComputeTotalPaymentDue rounds it to two decimals. This total is not
        ' multiplied by the exchange rate, unlike tax and withholding tax below.
        txtTotalBeforeDiscount.Text = CStr(LineTotal)

        ' With no currency or with PHP, the summed tax amounts are shown as they are. With any
        ' other currency they are multiplied by txtExchangeRate, which holds the rate of the last
        ' row read, i.e. the oldest line. For example, TaxTotal 50 at rate 56.500000 gives 2825.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = CStr(TaxTotal)
            txtWtaxAmount.Text = CStr(wTaxTotal)
        Else
            If cboCurrency.SelectedValue <> "PHP" Then
                txtTax.Text = CStr(TaxTotal * CDbl(txtExchangeRate.Text))
                txtWtaxAmount.Text = CStr(wTaxTotal * CDbl(txtExchangeRate.Text))
            Else
                txtTax.Text = CStr(TaxTotal)
                txtWtaxAmount.Text = CStr(wTaxTotal)
            End If
        End If

        'compute total payment due field
        ComputeTotalPaymentDue()

    End Sub

#End Region

#Region "ComputeTotalPaymentDue"
    ''' <summary>
    ''' Normalizes the five amount boxes to two-decimal text, with anything non-numeric or blank
    ''' becoming "0.00", and then derives the amount due. It reads txtDiscount and txtFreight as
    ''' they currently stand, since PopulateItems never sets them. It can therefore be called on its
    ''' own after the user edits those boxes.
    ''' </summary>
    Sub ComputeTotalPaymentDue()

        ' FormatNumber groups thousands with commas, so a value such as "1,000.00" must still pass
        ' IsNumeric and CDbl on the next call. This holds under a culture that uses comma
        ' grouping.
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

        ' The amount due is (total before discount + freight + tax) - discount - withholding tax.
        ' For example, 1,000.00 + 50.00 + 120.00 - 20.00 - 10.00 gives 1,140.00.
        txtTotalPaymentDue.Text = FormatNumber((CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text)) - CDbl(txtDiscount.Text) - CDbl(txtWtaxAmount.Text), 2)

    End Sub
#End Region

#Region "EscapeSql"
    ''' <summary>
    ''' Returns text meant to go inside a single-quoted SQL literal; the quotes themselves are
    ''' written by the caller. Nothing becomes "", and anything else is converted with ToString and
    ''' escaped by MySqlHelper.EscapeString, which backslash-escapes quotes and other special
    ''' characters.
    ''' </summary>
    Private Function EscapeSql(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value.ToString())
    End Function
#End Region

#End Region

End Class
