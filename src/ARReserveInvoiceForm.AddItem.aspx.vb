' Adds one item to the pending invoice lines of the current branch and user by inserting into
' invoicel with an empty transno. AddItem reads the customer's VAT group, VAT status, price list
' and withholding code, and then reads the item's price from that list for the session branch.
' From these it derives VAT, withholding tax, and local and foreign totals. Service documents
' insert a single zero-priced row. Other documents insert an FG row plus one RM row per BOM
' component in one statement. Every value is read from form controls or session, and every spliced
' text value passes through SqlText.
Imports System.Data
Imports BeldeTix.Classes
Imports System.Data.SqlClient
Imports BeldeTix.ModuleFunctions
Imports BeldeTix.BusinessPartners
Imports System.Web.UI

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The line is built in three steps: customer lookup, then item lookup (skipped for Service),
    ''' then tax math and insert. Each step uses values set by the one before it, so their order
    ''' matters.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim sqlStr As String = ""
        Dim bsp As New BasePage
        Dim dt As New DataTable
        ' This default of 1 survives when the item lookup is skipped or finds no row; otherwise it
        ' becomes the item's numinsales.
        Dim tQty As Double = 1.0
        Dim itmUoM As String = ""
        Dim invUoM As String = ""
        Dim tprice As Double = 0.0
        Dim vatCode As String = ""
        Dim vRate As String = ""
        Dim vatrate As Double = 0.0
        Dim taxamt As Double = 0.0
        Dim lineTotalLocal As Double = 0.0
        ' This constant is written into currencyCode, while the chosen currency goes into
        ' lineCurrency.
        Dim fxCurr As String = "PHP"
        Dim LineTotalFx As Double = 0.0
        Dim plist As String = ""
        Dim Linetotal As Double = 0.0
        Dim UnitPrice As Double = 0.0
        Dim ntxrCode As String = ""
        Dim itmgroup As String = ""
        Dim itemDesc As String = ""
        Dim isSalesBom As String = ""
        Dim BOMno As String = ""
        ' Y switches every tax formula below to treat the price as already including VAT.
        Dim cng_vat As String = "N"
        Dim dtCechVatgrp As New DataTable
        ' The left joins keep a customer with no tax group or price list, defaulting taxName to L
        ' and rate to 0. An unknown customer code returns no rows, so vatrate stays 0, plist stays
        ' empty and no withholding code is set.
        sqlStr = "select  ifnull(c.ECVatGroup,'') as ECVatGroup, " &
                         "         ifnull(t.name,'L') as taxName, " &
                         "         ifnull(p.listname,'') as listname, " &
                         "         ifnull(c.VatStatus,'') as VatStatus, " &
                         "         ifnull(c.WtCode,'') as WtCode, " &
                         "         ifnull(t.rate,'0') as rate From Customer c Left Join TaxGroup T on c.ECVatGroup = T.code Left Join pricelist P on c.listnum=P.listnum " &
                    "where c.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "' "
        dtCechVatgrp = bsp.GetSQLQuery(sqlStr, Session("dbName"))
        ' The loop keeps the values of the last row returned. The customer code is expected to
        ' match at most one row.
        For Each xRow In dtCechVatgrp.Rows
            vatCode = xRow("ECVatGroup")
            vatrate = xRow("rate")
            vRate = xRow("VatStatus")
            plist = xRow("listname")
            ntxrCode = xRow("wtcode")
            ' UCase makes the VAT03 comparison ignore letter case.
            If UCase(vatCode) = "VAT03" Then
                cng_vat = "Y"
            End If
        Next
        ' For Service, nothing is read from the item table. UnitPrice stays 0, so the tax,
        ' withholding and line totals computed later all come out 0.
        If cboDocType.SelectedValue = "Service" Then
            UnitPrice = 0
            itemDesc = ""
            itmUoM = ""
            itmgroup = ""
            invUoM = ""
            isSalesBom = "FG"
            ' BOMno is a String, so this stores the text 0.
            BOMno = 0
            tQty = 1.0
            Linetotal = 0
        Else
            ' The LEFT JOIN keeps an item that has no price in the customer's list for this
            ' branch, giving price 0. An unknown item code returns no rows, and the declared
            ' defaults then remain.
            sqlStr = "SELECT ifnull(p.price,0) as price, " &
                        "       ifnull(i.itmnme,'') as itmnme, " &
                        "       ifnull(i.salesUOM,'') as salesUOM, " &
                        "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " &
                        "       ifnull(i.numinsales,1) as numinsales, " &
                        "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " &
                        "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                        "       ifnull(i.bomID,0) as bomID" &
                        " FROM ITEM i LEFT JOIN prclst p " &
                        "on i.itmcode=p.itemcode and p.listname='" & SqlText(plist) & "' and p.brcode='" & SqlText(Session("brcode")) & "' " &
                        "Where i.itmcode = '" & SqlText(mItemcode) & "'"
            dt = bsp.GetSQLQuery(sqlStr, Session("dbName"))
            For Each xRow In dt.Rows
                UnitPrice = xRow.Item("price")
                itemDesc = xRow.Item("itmnme")
                itmUoM = xRow.Item("salesUOM")
                itmgroup = xRow.Item("itmsgrpcod")
                invUoM = xRow.Item("inventoryUoM")
                isSalesBom = xRow.Item("isSalesBom")
                BOMno = xRow.Item("bomID")
                ' tQty becomes the sales-unit multiplier. For example, price 50 with numinsales 12
                ' gives Linetotal 600.
                tQty = xRow.Item("numinsales")
                Linetotal = UnitPrice * tQty
            Next
        End If
        ' Writing 1 back into the textbox ensures that the later CDbl calls on it cannot fail on
        ' non-numeric text.
        If Not IsNumeric(txtExchangeRate.Text) Then
            txtExchangeRate.Text = "1"
        End If
        ' For any currency other than PHP, a zero rate is replaced by 1 and Linetotal is
        ' multiplied by the rate. For example, 600 at rate 56 gives 33600.
        If cboCurrency.SelectedValue <> "PHP" Then
            If CDbl(txtExchangeRate.Text) = 0.0 Then
                txtExchangeRate.Text = "1"
            End If
            Linetotal = Linetotal * CDbl(txtExchangeRate.Text)
        End If

        If cboDocType.SelectedValue = "Service" Then

            itmUoM = "" 'item uom
            invUoM = "" 'inventory uom    
            tQty = 1.0
            tprice = 0.0
            ' VAT applies only when the rate is positive and the customer's VatStatus is L. With
            ' UnitPrice 0 in this branch, taxamt ends up 0 either way.
            If vatrate > 0 And vRate = "L" Then
                If UCase(cng_vat) = "Y" Then
                    taxamt = (UnitPrice * tQty - tprice) - ((UnitPrice * tQty - tprice) / (1 + (vatrate / 100)))
                Else
                    taxamt = ((UnitPrice * tQty) - tprice) * (vatrate / 100)
                End If
            Else
                taxamt = 0
            End If

            Dim dtWTax As New DataTable
            Dim wtaxamt As Double
            ' Takes the single most recent withholding rate effective before now for the
            ' customer's code. If no row matches, wtaxamt keeps its Double default of 0.
            sqlStr = "Select Rate,        " & _
                    "category,        " & _
                    "BaseType FRom withholdingtax Where wtcode = '" & SqlText(ntxrCode) & "'    and effecDate < now() Order by effecdate desc Limit 1"
            dtWTax = bsp.GetSQLQuery(sqlStr, Session("dbName"))
            For Each xRow In dtWTax.Rows
                ' BaseType N uses the amount net of VAT as the base; any other value uses the
                ' amount gross of VAT. In inclusive mode, VAT is subtracted to get the net base;
                ' in exclusive mode, it is added to get the gross base.
                If Trim(xRow.Item("BaseType")) = "N" Then
                    If UCase(cng_vat) = "Y" Then
                        wtaxamt = ((UnitPrice * tQty - tprice - taxamt) * (CDbl(xRow.Item("rate")) / 100))
                    Else
                        wtaxamt = ((UnitPrice * tQty - tprice) * (CDbl(xRow.Item("rate")) / 100))
                    End If
                Else
                    If UCase(cng_vat) = "Y" Then
                        wtaxamt = ((UnitPrice * tQty - tprice) * (CDbl(xRow.Item("rate")) / 100))
                    Else
                        wtaxamt = ((UnitPrice * tQty - tprice + taxamt) * (CDbl(xRow.Item("rate")) / 100))
                    End If
                End If
                If Trim(xRow.Item("category")) = "I" Then
                    wtaxamt = wtaxamt
                Else
                    wtaxamt = wtaxamt
                End If

            Next
            ' In inclusive mode the price already contains VAT, so it becomes the local total as
            ' is. Otherwise VAT is added on top.
            If UCase(cng_vat) = "Y" Then
                lineTotalLocal = (UnitPrice * tQty - tprice)
            Else
                lineTotalLocal = (UnitPrice * tQty - tprice + taxamt)
            End If
            ' The local total is multiplied by the exchange rate, which is guaranteed numeric and,
            ' for non-PHP currencies, non-zero.
            LineTotalFx = lineTotalLocal * CDbl(txtExchangeRate.Text)

            ' Writes one row. serno and itemcd both receive the item code, qty is the literal 1
            ' and ItemsPerUnit receives tQty. Wtax is Y whenever the customer has a withholding
            ' code. vatinc takes the dropdown's index. ocrCode and ocrCode3 come from the
            ' customer's cost center and salesperson, falling back to empty text.
            sqlStr = "Insert Into invoicel ( " &
                          "transno,  " &
                          "brcode,  " &
                          "usercd,  " &
                          "serno,  " &
                          "itemcd,  " &
                          "itemnm,  " &
                          "unitprice,  " &
                          "currencyCode,  " &
                          "exchangeRate,  " &
                          "qty,  " &
                          "lnstatus,  " &
                          "wrhse,  " &
                          "UoMCode,  " &
                          "discount,  " &
                          "inventoryUOM,  " &
                          "ItemsPerUnit,  " &
                          "taxCode,  " &
                          "taxAmount,  " &
                          "lineTotalLocal,  " &
                          "lineCurrency,  " &
                          "lineTotalForeign,  " &
                          "Wtax,  " &
                          "WtaxAmount,  " &
                          "vatinc,  " &
                          "dtAdded,  " &
                          "ocrCode,  " &
                          "ocrCode2,  " &
                          "ocrCode3  " &
                        ") Values (  " &
                          "'',  " &
                          "'" & SqlText(Session("brcode")) & "', " &
                          " '" & SqlText(Session("usercd")) & "', " &
                          " '" & SqlText(Trim(mItemcode)) & "', " &
                          " '" & SqlText(Trim(mItemcode)) & "', " &
                          " '" & SqlText(Trim(itemDesc)) & "', " &
                          " '" & Linetotal & "', " &
                          " '" & fxCurr & "', " &
                          " '" & CDbl(txtExchangeRate.Text) & "', " &
                          " '" & 1.0 & "', " &
                          " '', " &
                          " '" & SqlText(cboWarehouse.SelectedValue) & "', " &
                          " '" & SqlText(Trim(UCase(itmUoM))) & "', " &
                          " '" & tprice & "', " &
                          " '" & SqlText(invUoM) & "', " &
                          " '" & tQty & "', " &
                          " '" & SqlText(vatCode) & "', " &
                          " '" & taxamt & "', " &
                          " '" & lineTotalLocal & "', " &
                          " '" & SqlText(cboCurrency.SelectedValue) & "', " &
                          " '" & LineTotalFx & "', " &
                          " '" & IIf(ntxrCode = "", "N", "Y") & "', " &
                          " '" & wtaxamt & "', " &
                          " '" & cboDefVatInc.SelectedIndex & "', " &
                          " now(), " &
                          " IFNULL((select u_cost_center from customer where code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),''), " &
                          " '', " &
                          " IFNULL((select s.U_SalesEmpCode from salesemp s join customer c on c.slpcode=s.sempcd where c.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),'') " &
                          " ) "
            ' The statement runs immediately, so the new row exists before the caller refreshes
            ' the line list.
            bsp.RunSQL(sqlStr, Session("dbName"))
        Else
            ' This branch covers every document type other than Service, whether or not the item
            ' is flagged as a sales BOM.
            Dim dtItemsBOM As New DataTable
            tprice = 0.0
            ' Worked example at 12%: in inclusive mode, a price of 1120 gives 1120 − 1120/1.12 =
            ' 120 VAT. In exclusive mode, a price of 1000 gives 1000 × 0.12 = 120 VAT. tprice is
            ' 0, so subtracting it has no effect.
            If vatrate > 0 And vRate = "L" Then
                If UCase(cng_vat) = "Y" Then
                    taxamt = (UnitPrice * tQty - tprice) - ((UnitPrice * tQty - tprice) / (1 + (vatrate / 100)))
                Else
                    taxamt = ((UnitPrice * tQty) - tprice) * (vatrate / 100)
                End If
            Else
                taxamt = 0
            End If

            ' Same withholding rules as the Service branch. At 2% with price 1000 and VAT 120 in
            ' exclusive mode, base N gives 1000 × 0.02 = 20 and any other base gives 1120 × 0.02 =
            ' 22.4.
            Dim dtWTax As New DataTable
            Dim wtaxamt As Double
            sqlStr = "Select Rate,        " &
                    "category,        " &
                    "BaseType FRom withholdingtax Where wtcode = '" & SqlText(ntxrCode) & "'    and effecDate < now() Order by effecdate desc Limit 1"
            dtWTax = bsp.GetSQLQuery(sqlStr, Session("dbName"))
            For Each xRow In dtWTax.Rows
                If Trim(xRow.Item("BaseType")) = "N" Then
                    If UCase(cng_vat) = "Y" Then
                        wtaxamt = ((UnitPrice * tQty - tprice - taxamt) * (CDbl(xRow.Item("rate")) / 100))
                    Else
                        wtaxamt = ((UnitPrice * tQty - tprice) * (CDbl(xRow.Item("rate")) / 100))
                    End If
                Else
                    If UCase(cng_vat) = "Y" Then
                        wtaxamt = ((UnitPrice * tQty - tprice) * (CDbl(xRow.Item("rate")) / 100))
                    Else
                        wtaxamt = ((UnitPrice * tQty - tprice + taxamt) * (CDbl(xRow.Item("rate")) / 100))
                    End If
                End If
                If Trim(xRow.Item("category")) = "I" Then
                    wtaxamt = wtaxamt
                Else
                    wtaxamt = wtaxamt
                End If

            Next
            ' Continuing the example, exclusive mode gives 1000 + 120 = 1120, while inclusive mode
            ' keeps 1120 unchanged.
            If UCase(cng_vat) = "Y" Then
                lineTotalLocal = (UnitPrice * tQty - tprice)
            Else
                lineTotalLocal = (UnitPrice * tQty - tprice + taxamt)
            End If
            ' This total and the others above are the only money values the FG row carries. The
            ' vatinc column here takes the dropdown's selected value.
            LineTotalFx = lineTotalLocal * CDbl(txtExchangeRate.Text)

            'This is for Get the lists of the Raw Materials for BOM which used to insert itms + rm in invoice
            sqlStr = "Insert Into invoicel ( " &
                          "transno,  " &
                          "brcode,  " &
                          "usercd,  " &
                          "serno,  " &
                          "itemcd,  " &
                          "itemnm,  " &
                          "unitprice,  " &
                          "currencyCode,  " &
                          "exchangeRate,  " &
                          "qty,  " &
                          "lnstatus,  " &
                          "wrhse,  " &
                          "UoMCode,  " &
                          "dtAdded,  " &
                          "bomID,  " &
                          "bomClass,  " &
                          "discount,  " &
                          "inventoryUOM,  " &
                          "ItemsPerUnit,  " &
                          "taxCode,  " &
                          "taxAmount,  " &
                          "lineTotalLocal,  " &
                          "lineCurrency,  " &
                          "lineTotalForeign,  " &
                          "Wtax,  " &
                          "WtaxAmount,  " &
                          "vatinc,  " &
                          "ocrCode,  " &
                          "ocrCode2,  " &
                          "ocrCode3  " &
                       ") " &
                     "     ( " &
                     "     SELECT   " &
                     "      '', " &
                     "       '" & SqlText(Session("brcode")) & "', " &
                     "       '" & SqlText(Session("usercd")) & "', " &
                     "       '" & SqlText(Trim(mItemcode)) & "', " &
                     "       '" & SqlText(Trim(mItemcode)) & "', " &
                     "       '" & SqlText(Trim(itemDesc)) & "', " &
                     "       '" & Linetotal & "', " &
                     "       '" & fxCurr & "', " &
                     "       '" & CDbl(txtExchangeRate.Text) & "', " &
                     "       '" & 1.0 & "', " &
                     "       '', " &
                     "       '" & SqlText(cboWarehouse.SelectedValue) & "', " &
                     "       '" & SqlText(Trim(UCase(itmUoM))) & "', " &
                     "       now(), " &
                     "       '" & SqlText(BOMno) & "', " &
                     "       'FG', " &
                     "       '" & tprice & "', " &
                     "       '" & SqlText(invUoM) & "', " &
                     "       '" & tQty & "', " &
                     "       '" & SqlText(vatCode) & "', " &
                     "       '" & taxamt & "', " &
                     "       '" & lineTotalLocal & "', " &
                     "       '" & SqlText(cboCurrency.SelectedValue) & "', " &
                     "       '" & LineTotalFx & "', " &
                     "       '" & IIf(ntxrCode = "", "N", "Y") & "', " &
                     "       '" & wtaxamt & "', " &
                     "       '" & SqlText(cboDefVatInc.SelectedValue) & "', " &
                     "       IFNULL((select u_cost_center from customer where code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),''), " &
                     "       IFNULL((select u_brand from item where itmcode = '" & SqlText(Trim(mItemcode)) & "'),''), " &
                     "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer c on c.slpcode=s.sempcd where c.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),'') " &
                    "   ) " &
                    "   UNION ALL " &
                     "   ( " &
                    "     SELECT  " &
                 "       '', " &
                 "       '" & SqlText(Session("brcode")) & "', " &
                 "       '" & SqlText(Session("usercd")) & "', " &
                 "       i.itmcode, " &
                 "       i.itmcode, " &
                 "       i.itmnme, " &
                 "       i.unitprice, " &
                 "       '" & fxCurr & "', " &
                 "       '" & CDbl(txtExchangeRate.Text) & "', " &
                 "       (" & 1.0 & " * b.qty) , " &
                 "       '', " &
                 "       '" & SqlText(cboWarehouse.SelectedValue) & "', " &
                 "       b.UoM, " &
                 "       now(), " &
                 "       '" & SqlText(BOMno) & "', " &
                 "       'RM', " &
                 "       '" & 0 & "', " &
                 "       i.inventoryUOM, " &
                 "       '" & 1 & "', " &
                 "       '" & SqlText(vatCode) & "', " &
                 "       0, " &
                 "       0 , " &
                 "       '" & SqlText(cboCurrency.SelectedValue) & "', " &
                 "       0, " &
                 "       'N', " &
                 "       '0', " &
                 "       '" & SqlText(cboDefVatInc.SelectedValue) & "', " &
                 "       IFNULL((select u_cost_center from customer where code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),''), " &
                 "       IFNULL(i.u_brand,'0'), " &
                 "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer c on c.slpcode=s.sempcd where c.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),'') " &
                            "     FROM bomrawmaterials b  " &
                            "     LEFT JOIN Item i on i.itmcode=b.itemcode  " &
                            "     Where b.bomID = '" & SqlText(BOMno) & "'   " &
                    "   ) " &
                   "  "
            ' One statement writes the header row tagged 'FG' plus one 'RM' row per
            ' bomrawmaterials row of BOMno. isSalesBom is never checked, so a plain item also gets
            ' an 'FG' row, with no RM rows when no component rows match its bomID. RM rows carry
            ' zero tax, withholding and totals, so only the FG row holds money.
            bsp.RunSQL(sqlStr, Session("dbName"))
        End If

    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing into empty text and session objects into strings.
    ''' MySqlHelper.EscapeString then escapes quote and backslash characters so the value can sit
    ''' inside the single-quoted literals built above.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
