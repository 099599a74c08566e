Imports System.Data
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Class DeliveryForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Adds one delivery line for the given item code to deliveryl. It uses the customer, document
    ''' type, currency and exchange rate currently on the page. It reads the customer's tax group,
    ''' tax rate, VAT status and price list, then prices the item from that list for the session
    ''' branch. It converts the unit price when a non-PHP currency is chosen, works out tax and line
    ''' totals, resolves up to five dimension codes and runs one INSERT. For non-service documents
    ''' that INSERT also adds one row per raw material of the item's BOM. Nothing is returned.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim vSQL As String = ""
        Dim bp As New BasePage
        Dim mPrice As New DataTable
        Dim mQty As Double = 1
        Dim uom As String = ""
        Dim invuom As String = ""
        Dim dcnt As Double = 0
        Dim dramt As Double = 0
        Dim taxcd As String = ""
        Dim vatinc As String = ""
        Dim taxrate As Double = 0
        Dim taxamt As Double = 0
        Dim curr As String = "PHP"
        Dim lineTotal As Double = 0
        Dim lineTotalFC As Double = 0
        Dim pricelist As String = ""
        Dim unitPrice As Double = 0
        Dim itemPrice As Double = 0
        Dim itmname As String = ""
        Dim itmGrpCde As String = ""
        Dim bomID As String = ""
        Dim bomclass As String = ""
        Dim vatgourpCalc As String = "N"
        Dim mwarrantyOption As String = ""
        Dim mVatGroup As New DataTable

        ' One row per customer code is expected. A missing tax group, price list, VAT status or
        ' rate comes back as empty text or '0', so the assignments below never receive DBNull.
        vSQL = "select  ifnull(c.ECVatGroup,'') as ECVatGroup, " &
                "         ifnull(t.name,'L') as taxName, " &
                "         ifnull(p.listname,'') as listname, " &
                "         ifnull(c.VatStatus,'') as VatStatus, " &
                "         ifnull(t.rate,'0') as rate " &
                "From Customer c " &
                "Left Join TaxGroup T on c.ECVatGroup = T.code " &
                "Left Join pricelist P on c.listnum=P.listnum " &
                "where c.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "' "

        mVatGroup = bp.GetSQLQuery(vSQL, Session("dbName"))
        ' If several rows come back, the last row's values win. If none come back, the defaults
        ' above stay: the tax rate is 0, no tax is computed, and the item is priced against an
        ' empty list name.
        For Each drVatGroup As Object In mVatGroup.Rows
            taxcd = drVatGroup("ECVatGroup")
            taxrate = drVatGroup("rate")
            vatinc = drVatGroup("VatStatus")
            pricelist = drVatGroup("listname")
            ' Tax group VAT03, compared case-insensitively, makes the later calculations treat the
            ' price as VAT-inclusive. Tax is then taken out of the amount instead of added to it,
            ' and the line total is not increased.
            If UCase(taxcd) = "VAT03" Then
                vatgourpCalc = "Y"
            End If
        Next drVatGroup


        ' Service lines carry no item data. Price, name and units are blanked, so every amount
        ' computed further down for a service line comes out as zero.
        If cboDocType.SelectedValue = "Service" Then
            itemPrice = 0
            itmname = ""
            uom = ""
            itmGrpCde = "" : invuom = "" : bomclass = "FG"
            bomID = 0 : mQty = 1 : unitPrice = 0
        Else


            ' The LEFT JOIN keeps an active item even when it has no price in the customer's list
            ' for the session branch; its price then reads as 0. Inactive or unknown codes return
            ' no rows, and the defaults declared above go through to the insert unchanged.
            vSQL = "SELECT ifnull(p.price,0) as price, " &
                  "       ifnull(i.itmnme,'') as itmnme, " &
                  "       ifnull(i.salesUOM,'') as salesUOM, " &
                  "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " &
                  "       ifnull(i.numinsales,1) as numinsales, " &
                  "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " &
                  "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                  "       ifnull(i.bomID,0) as bomID, " &
                  "       ifnull(i.WarrntTmpl,'') as WarrntTmpl" &
                  " FROM ITEM i " &
                  " LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & SqlText(pricelist) & "' and p.brcode='" & SqlText(Session("brcode")) & "' " &
                  "Where i.itmcode = '" & SqlText(mItemcode) & "' and i.isactive=1 "
            mPrice = bp.GetSQLQuery(vSQL, Session("dbName"))

            ' If more than one price row matches, the last row read is the one kept.
            For Each drPrice As Object In mPrice.Rows
                itemPrice = drPrice("price")
                itmname = drPrice("itmnme")
                uom = drPrice("salesUOM")
                itmGrpCde = drPrice("itmsgrpcod")
                invuom = drPrice("inventoryUoM")
                bomclass = drPrice("isSalesBom")
                bomID = drPrice("bomID")
                ' numinsales defaults to 1 and is the multiplier for the sales-unit price; it is
                ' later stored as ItemsPerUnit.
                mQty = drPrice("numinsales")
                mwarrantyOption = drPrice("WarrntTmpl")
                ' The unit price is per sales unit. For example, a list price of 50 with
                ' numinsales 12 gives 600.
                unitPrice = itemPrice * mQty
            Next drPrice
        End If
        ' Only a non-PHP currency reads and adjusts the exchange-rate box. For PHP, the box text
        ' is used as it stands when the foreign total is computed further down.
        If cboCurrency.SelectedValue <> "PHP" Then

            curr = cboCurrency.SelectedValue

            ' Non-numeric or zero rates are replaced by 1, so the conversion below leaves the
            ' price unchanged. The numeric check comes first because the zero comparison converts
            ' the text to a number.
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = 1
            End If

            If txtExchangeRate.Text = 0 Then
                txtExchangeRate.Text = 1
            End If

            ' The rate text is converted implicitly to a number; a rate of 2 turns a 600 unit
            ' price into 1200. Tax and totals below still use itemPrice times the sales quantity,
            ' not this converted price.
            unitPrice = unitPrice * txtExchangeRate.Text
        End If


        ' In the service branch, units are forced to empty and the quantity per unit to 1. The
        ' discount is 0 on every path in this method.
        If cboDocType.SelectedValue = "Service" Then
            uom = ""
            invuom = ""
            mQty = 1
            dcnt = 0
            ' Tax is computed only when the customer's rate is positive and its VAT status is
            ' exactly "L"; any other status gives zero tax.
            If taxrate > 0 And vatinc = "L" Then

                ' In the inclusive (VAT03) case, a gross of 112 at rate 12 gives tax of 112 − 112
                ' / 1.12 = 12. In the exclusive case, 100 at rate 12 gives tax of 100 × 0.12 = 12.
                If UCase(vatgourpCalc) = "Y" Then
                    taxamt = (itemPrice * mQty - dcnt) - (itemPrice * mQty - dcnt) / (1 + taxrate / 100)
                Else
                    taxamt = ((itemPrice * mQty) - dcnt) * (taxrate / 100)
                End If
            Else
                taxamt = 0
            End If

            ' For VAT03 the gross already contains the tax, so the total stays 112 in the example
            ' above; otherwise tax is added, 100 + 12 = 112. In this branch itemPrice is 0, so tax
            ' and both totals end up 0.
            If UCase(vatgourpCalc) = "Y" Then
                lineTotal = (itemPrice * mQty) - dcnt
            Else
                lineTotal = ((itemPrice * mQty) - dcnt) + taxamt
            End If

            ' The foreign total multiplies the local total by the rate text, so that text must
            ' convert to a number here. For non-PHP currencies the replacement above ensures this.
            lineTotalFC = lineTotal * txtExchangeRate.Text
            'if your item has dimension

            '***********************OCRCODE**************************************
            Dim mOcrCodeActive, mOcrCodeActive2, mOcrCodeActive3, mOcrCodeActive4, mOcrCodeActive5, mOCRCODE, mOCRCODE2, mOCRCODE3 As String
            Dim mOCRCODE4, mOCRCODE5 As String
            mOcrCodeActive = ""
            mOcrCodeActive2 = ""
            mOcrCodeActive3 = ""
            mOcrCodeActive4 = ""
            mOcrCodeActive5 = ""
            ' "''" is an SQL empty-string literal. When a dimension is inactive or has no stored
            ' query, the INSERT wraps it as IFNULL(('' ),'') and the column receives an empty
            ' string.
            mOCRCODE = "''"
            mOCRCODE2 = "''"
            mOCRCODE3 = "''"
            mOCRCODE4 = "''"
            mOCRCODE5 = "''"


            Dim mDimension As New DataTable
            ' Activity flags are read by display name, "Dimension 1" to "Dimension 5". Rows with
            ' any other name are ignored, and a flag without a matching row keeps its empty
            ' initial value.
            vSQL = "Select dimName, " &
                   "      ifnull(dimActive,0) as dimActive, " &
                   "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
            mDimension = bp.GetSQLQuery(vSQL, Session("dbName"))
            For Each drDimension As Object In mDimension.Rows
                Select Case drDimension("dimName")
                    Case "Dimension 1"
                        mOcrCodeActive = drDimension("dimActive")
                    Case "Dimension 2"
                        mOcrCodeActive2 = drDimension("dimActive")
                    Case "Dimension 3"
                        mOcrCodeActive3 = drDimension("dimActive")
                    Case "Dimension 4"
                        mOcrCodeActive4 = drDimension("dimActive")
                    Case "Dimension 5"
                        mOcrCodeActive5 = drDimension("dimActive")
                End Select
            Next drDimension


            ' For an active dimension, the column value comes from a query text stored in qfields
            ' for module 34 and field ocrCode. That text is embedded as a subquery in the INSERT,
            ' so it has to yield a single value.
            If mOcrCodeActive = 1 Then
                Dim mOCRTable As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode' "

                mOCRTable = bp.GetSQLQuery(vSQL, Session("dbName"))

                ' If qfields has several active rows for the field, the last one read is used. If
                ' it has none, the "''" default stays.
                For Each drOcr As Object In mOCRTable.Rows
                    mOCRCODE = drOcr("queryString")
                Next drOcr

                ' Placeholders in the stored query are replaced with the escaped customer code,
                ' item code and session user, so the dimension value can depend on the line's
                ' customer, item and user. The user code is escaped by doubling single quotes
                ' instead of through SqlText.
                mOCRCODE = Replace(mOCRCODE, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE = Replace(mOCRCODE, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE = Replace(mOCRCODE, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE = "''"
            End If

            ' Dimensions 2 to 5 repeat the same lookup against fields ocrCode2 to ocrCode5, each
            ' filling its own variable independently of the others.
            If mOcrCodeActive2 = 1 Then
                Dim mOCRTable2 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode2' "

                mOCRTable2 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr2 As Object In mOCRTable2.Rows
                    mOCRCODE2 = drOcr2("queryString")
                Next drOcr2

                mOCRCODE2 = Replace(mOCRCODE2, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE2 = Replace(mOCRCODE2, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE2 = Replace(mOCRCODE2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE2 = "''"
            End If

            If mOcrCodeActive3 = 1 Then
                Dim mOCRTable3 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode3' "

                mOCRTable3 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr3 As Object In mOCRTable3.Rows
                    mOCRCODE3 = drOcr3("queryString")
                Next drOcr3

                mOCRCODE3 = Replace(mOCRCODE3, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE3 = Replace(mOCRCODE3, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE3 = Replace(mOCRCODE3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE3 = "''"
            End If

            If mOcrCodeActive4 = 1 Then
                Dim mOCRTable4 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode4' "

                mOCRTable4 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr4 As Object In mOCRTable4.Rows
                    mOCRCODE4 = drOcr4("queryString")
                Next drOcr4

                mOCRCODE4 = Replace(mOCRCODE4, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE4 = Replace(mOCRCODE4, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE4 = Replace(mOCRCODE4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE4 = "''"
            End If

            If mOcrCodeActive5 = 1 Then
                Dim mOCRTable5 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode5' "

                mOCRTable5 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr5 As Object In mOCRTable5.Rows
                    mOCRCODE5 = drOcr5("queryString")
                Next drOcr5

                mOCRCODE5 = Replace(mOCRCODE5, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE5 = Replace(mOCRCODE5, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE5 = Replace(mOCRCODE5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE5 = "''"
            End If
            '***********************OCRCODE**************************************

            vSQL = "Insert Into deliveryl ( " &
                   "transno, " &
                   " brcode, " &
                   " usercd, " &
                   " serno, " &
                   " itemcd, " &
                   " itemnm, " &
                   " unitprice, " &
                   " currencyCode, " &
                   " exchangeRate, " &
                   " qty, " &
                   " lnstatus, " &
                   " wrhse, " &
                   " UoMCode, " &
                   " discount, " &
                   " discountamount, " &
                   " inventoryUOM, " &
                   " ItemsPerUnit, " &
                   " taxCode, " &
                   " taxAmount, " &
                   " lineTotalLocal, " &
                   " lineCurrency, " &
                   " lineTotalForeign, " &
                   " vatinc, " &
                   " WarrntTmpl, " &
                   " dtAdded, " &
                   " ocrCode, " &
                   " ocrCode2, " &
                   " ocrCode3, " &
                   " ocrCode4, " &
                   " ocrCode5 " &
                   " ) " &
                   "Values ( " &
                   " '" & SqlText(Trim(txtTransNo.Text)) & "', " &
                   " '" & SqlText(Session("brcode")) & "', " &
                   " '" & SqlText(Session("usercd")) & "', " &
                   " '" & SqlText(Trim(mItemcode)) & "', " &
                   " '" & SqlText(Trim(mItemcode)) & "', " &
                   " '" & SqlText(Trim(itmname)) & "', " &
                   " '" & unitPrice & "', " &
                   " '" & SqlText(curr) & "', " &
                   " '" & CDbl(txtExchangeRate.Text) & "', " &
                   " '" & 1.0 & "', " &
                   " '', " &
                   " 'WHSEMAIN', " &
                   " '" & SqlText(Trim(UCase(uom))) & "', " &
                   " '" & dcnt & "', " &
                   " '" & dramt & "', " &
                   " '" & SqlText(invuom) & "', " &
                   " '" & mQty & "', " &
                   " '" & SqlText(taxcd) & "', " &
                   " '" & taxamt & "', " &
                   " '" & lineTotal & "', " &
                   " '" & SqlText(cboCurrency.SelectedValue) & "', " &
                   " '" & lineTotalFC & "', " &
                   " '" & vatgourpCalc & "', " &
                   " '" & SqlText(mwarrantyOption) & "', " &
                    " now(), " &
                   " IFNULL((" & mOCRCODE & "),''), " &
                   " IFNULL((" & mOCRCODE2 & "),''), " &
                   " IFNULL((" & mOCRCODE3 & "),''), " &
                   " IFNULL((" & mOCRCODE4 & "),''), " &
                   " IFNULL((" & mOCRCODE5 & "),'') " &
                   " ) "
            ' This writes exactly one deliveryl row under the page's transaction number. serno and
            ' itemcd both take the item code, qty is the literal 1.0 and the warehouse is
            ' WHSEMAIN. vatinc stores the VAT03 flag, "Y" or "N". Every value, numbers included,
            ' is sent as a quoted literal. Each ocrCode column holds its dimension subquery's
            ' result or an empty string.
            bp.RunSQL(vSQL, Session("dbName"))

        Else

            ' The non-service branch follows the same tax and total rules as the service branch,
            ' but with the real list price and sales quantity. Example: list price 50, numinsales
            ' 12, rate 12, not VAT03 gives tax = 600 × 0.12 = 72 and a line total of 672.
            Dim mBomRawMaterials As New DataTable
            dcnt = 0

            If taxrate > 0 And vatinc = "L" Then

                If UCase(vatgourpCalc) = "Y" Then
                    taxamt = (itemPrice * mQty - dcnt) - (itemPrice * mQty - dcnt) / (1 + taxrate / 100)
                Else
                    taxamt = ((itemPrice * mQty) - dcnt) * (taxrate / 100)
                End If
            Else
                taxamt = 0
            End If

            If UCase(vatgourpCalc) = "Y" Then
                lineTotal = (itemPrice * mQty) - dcnt
            Else
                lineTotal = ((itemPrice * mQty) - dcnt) + taxamt
            End If

            ' As in the service branch, the foreign total depends on the exchange-rate text being
            ' numeric.
            lineTotalFC = lineTotal * txtExchangeRate.Text
            'if your item has dimension

            '***********************OCRCODE**************************************
            Dim mOcrCodeActive, mOcrCodeActive2, mOcrCodeActive3, mOcrCodeActive4, mOcrCodeActive5, mOCRCODE, mOCRCODE2, mOCRCODE3 As String
            ' The dimension lookup below repeats the one in the service branch step for step. A
            ' change to one should be made in the other, or the two line types will store
            ' dimension codes differently.
            Dim mOCRCODE4, mOCRCODE5 As String
            mOcrCodeActive = ""
            mOcrCodeActive2 = ""
            mOcrCodeActive3 = ""
            mOcrCodeActive4 = ""
            mOcrCodeActive5 = ""
            mOCRCODE = "''"
            mOCRCODE2 = "''"
            mOCRCODE3 = "''"
            mOCRCODE4 = "''"
            mOCRCODE5 = "''"


            Dim mDimension As New DataTable
            vSQL = "Select dimName, " &
                   "      ifnull(dimActive,0) as dimActive, " &
                   "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
            mDimension = bp.GetSQLQuery(vSQL, Session("dbName"))
            For Each drDimension As Object In mDimension.Rows
                Select Case drDimension("dimName")
                    Case "Dimension 1"
                        mOcrCodeActive = drDimension("dimActive")
                    Case "Dimension 2"
                        mOcrCodeActive2 = drDimension("dimActive")
                    Case "Dimension 3"
                        mOcrCodeActive3 = drDimension("dimActive")
                    Case "Dimension 4"
                        mOcrCodeActive4 = drDimension("dimActive")
                    Case "Dimension 5"
                        mOcrCodeActive5 = drDimension("dimActive")
                End Select
            Next drDimension


            ' This is the same qfields lookup and placeholder substitution as above, run again for
            ' ocrCode through ocrCode5.
            If mOcrCodeActive = 1 Then
                Dim mOCRTable As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode' "

                mOCRTable = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr As Object In mOCRTable.Rows
                    mOCRCODE = drOcr("queryString")
                Next drOcr

                mOCRCODE = Replace(mOCRCODE, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE = Replace(mOCRCODE, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE = Replace(mOCRCODE, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE = "''"
            End If

            If mOcrCodeActive2 = 1 Then
                Dim mOCRTable2 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode2' "

                mOCRTable2 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr2 As Object In mOCRTable2.Rows
                    mOCRCODE2 = drOcr2("queryString")
                Next drOcr2

                mOCRCODE2 = Replace(mOCRCODE2, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE2 = Replace(mOCRCODE2, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE2 = Replace(mOCRCODE2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE2 = "''"
            End If

            If mOcrCodeActive3 = 1 Then
                Dim mOCRTable3 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode3' "

                mOCRTable3 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr3 As Object In mOCRTable3.Rows
                    mOCRCODE3 = drOcr3("queryString")
                Next drOcr3

                mOCRCODE3 = Replace(mOCRCODE3, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE3 = Replace(mOCRCODE3, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE3 = Replace(mOCRCODE3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE3 = "''"
            End If

            If mOcrCodeActive4 = 1 Then
                Dim mOCRTable4 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode4' "

                mOCRTable4 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr4 As Object In mOCRTable4.Rows
                    mOCRCODE4 = drOcr4("queryString")
                Next drOcr4

                mOCRCODE4 = Replace(mOCRCODE4, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE4 = Replace(mOCRCODE4, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE4 = Replace(mOCRCODE4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE4 = "''"
            End If

            If mOcrCodeActive5 = 1 Then
                Dim mOCRTable5 As New DataTable

                vSQL = "SELECT queryString From qfields " &
                    "Where isActive=1 and moduleID = '" & 34 & "' " &
                    "   and fieldName = 'ocrCode5' "

                mOCRTable5 = bp.GetSQLQuery(vSQL, Session("dbName"))

                For Each drOcr5 As Object In mOCRTable5.Rows
                    mOCRCODE5 = drOcr5("queryString")
                Next drOcr5

                mOCRCODE5 = Replace(mOCRCODE5, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                mOCRCODE5 = Replace(mOCRCODE5, "@itemCode", Trim(SqlText(mItemcode)))
                mOCRCODE5 = Replace(mOCRCODE5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOCRCODE5 = "''"
            End If
            '***********************OCRCODE**************************************

            vSQL = "Insert Into deliveryl ( " &
                   "transno, " &
                   " brcode, " &
                   " usercd, " &
                   " serno, " &
                   " itemcd, " &
                   " itemnm, " &
                   " unitprice, " &
                   " currencyCode, " &
                   " exchangeRate, " &
                   " qty, " &
                   " lnstatus, " &
                   " wrhse, " &
                   " UoMCode, " &
                   " dtAdded, " &
                   " bomID, " &
                   " bomClass, " &
                   " discount, " &
                   " discountamount, " &
                   " inventoryUOM, " &
                   " ItemsPerUnit, " &
                   " taxCode, " &
                   " taxAmount, " &
                   " lineTotalLocal, " &
                   " lineCurrency, " &
                   " lineTotalForeign, " &
                   " WarrntTmpl, " &
                   " vatInc, " &
                   " ocrCode, " &
                   " ocrCode2, " &
                   " ocrCode3, " &
                   " ocrCode4, " &
                   " ocrCode5 " &
                   " ) " &
                   " SELECT " &
                   "   transno, " &
                   "   brcode, " &
                   "   usercd, " &
                   "   serno, " &
                   "   itemcd, " &
                   "   itemnm, " &
                   "   unitprice, " &
                   "   currencyCode, " &
                   "   exchangeRate, " &
                   "   qty, " &
                   "   lnstatus, " &
                   "   wrhse, " &
                   "   UoMCode, " &
                   "   dtAdded, " &
                   "   bomID, " &
                   "   bomClass, " &
                   "   discount, " &
                   "   discountamount, " &
                   "   inventoryUOM, " &
                   "   ItemsPerUnit, " &
                   "   taxCode, " &
                   "   taxAmount, " &
                   "   lineTotalLocal, " &
                   "   lineCurrency, " &
                   "   lineTotalForeign, " &
                   "   WarrntTmpl, " &
                   "   vatInc, " &
                   "   ocrCode, " &
                   "   ocrCode2, " &
                   "   ocrCode3, " &
                   "   ocrCode4, " &
                   "   ocrCode5   " &
                   "From " &
                   "   ( " &
                   "      ( " &
                   "         SELECT " &
                   "            '' as transno, " &
                   "           '" & SqlText(Session("brcode")) & "' as brcode, " &
                   "           '" & SqlText(Session("usercd")) & "' as usercd, " &
                   "           '" & SqlText(Trim(mItemcode)) & "' as serno, " &
                   "           '" & SqlText(Trim(mItemcode)) & "' as itemcd, " &
                   "           '" & SqlText(Trim(itmname)) & "' as itemnm, " &
                   "           '" & unitPrice & "' as unitprice, " &
                   "           '" & SqlText(curr) & "' as currencyCode, " &
                   "           '" & CDbl(txtExchangeRate.Text) & "' as exchangeRate, " &
                   "           '" & 1.0 & "' as qty, " &
                   "           '' as lnstatus, " &
                   "           'WHSEMAIN' as wrhse, " &
                   "           '" & SqlText(Trim(UCase(uom))) & "' as UoMCode, " &
                   "           now() as dtAdded, " &
                   "           '" & SqlText(bomID) & "' as bomID, " &
                   "           'FG' as bomClass, " &
                   "           '" & dcnt & "' as discount, " &
                   "           '" & dramt & "' as discountamount, " &
                   "           '" & SqlText(invuom) & "' as inventoryUOM, " &
                   "           '" & mQty & "' as ItemsPerUnit, " &
                   "           '" & SqlText(taxcd) & "' as taxCode, " &
                   "           '" & taxamt & "' as taxAmount, " &
                   "           '" & lineTotal & "' as lineTotalLocal, " &
                   "           '" & SqlText(cboCurrency.SelectedValue) & "' as lineCurrency, " &
                   "           '" & lineTotalFC & "' as lineTotalForeign, " &
                   "           '" & SqlText(mwarrantyOption) & "' as WarrntTmpl, " &
                   "           'N' as vatInc, " &
                   "           IFNULL((" & mOCRCODE & "),'') as ocrCode, " &
                   "           IFNULL((" & mOCRCODE2 & "),'') as ocrCode2, " &
                   "           IFNULL((" & mOCRCODE3 & "),'') as ocrCode3, " &
                   "           IFNULL((" & mOCRCODE4 & "),'') as ocrCode4, " &
                   "           IFNULL((" & mOCRCODE5 & "),'') as ocrCode5, " &
                   "           0 as orderno " &
                   "       ) " &
                   "       UNION ALL " &
                   "       ( " &
                   "         SELECT  " &
                   "           '' as transno, " &
                   "           '" & SqlText(Session("brcode")) & "' as brcode, " &
                   "           '" & SqlText(Session("usercd")) & "' as usercd, " &
                   "           i.itmcode as serno, " &
                   "           i.itmcode as itemcd, " &
                   "           i.itmnme as itemnm, " &
                   "           i.unitprice as unitprice, " &
                   "           '" & SqlText(curr) & "' as currencyCode, " &
                   "           '" & CDbl(txtExchangeRate.Text) & "' as exchangeRate, " &
                   "           (" & 1.0 & " * b.qty) as qty, " &
                   "           '' as lnstatus, " &
                   "           'WHSEMAIN' as wrhse, " &
                   "           b.UoM as UoMCode, " &
                   "           now() as dtAdded, " &
                   "           '" & SqlText(bomID) & "' as bomID, " &
                   "           'FG' as bomClass, " &
                   "           '" & 0 & "' as discount, " &
                   "           '" & 0 & "' as discountamount, " &
                   "           i.inventoryUOM as inventoryUOM, " &
                   "           '" & 1 & "' as ItemsPerUnit, " &
                   "           '" & SqlText(taxcd) & "' as taxCode, " &
                   "           0 as taxAmount, " &
                   "           0 as lineTotalLocal, " &
                   "           '" & SqlText(cboCurrency.SelectedValue) & "' as lineCurrency, " &
                   "           0 as lineTotalForeign, " &
                   "           '" & SqlText(mwarrantyOption) & "' as WarrntTmpl, " &
                   "           'N' as vatInc, " &
                   "           IFNULL((" & mOCRCODE & "),'') as ocrCode, " &
                   "           IFNULL((" & mOCRCODE2 & "),'') as ocrCode2, " &
                   "           IFNULL((" & mOCRCODE3 & "),'') as ocrCode3, " &
                   "           IFNULL((" & mOCRCODE4 & "),'') as ocrCode4, " &
                   "           IFNULL((" & mOCRCODE5 & "),'') as ocrCode5, " &
                   "           1 as orderno " &
                   "         FROM bomrawmaterials b  " &
                   "         LEFT JOIN Item i on i.itmcode=b.itemcode  " &
                   "         Where b.bomID = '" & SqlText(bomID) & "' and b.bomID <> '0'  " &
                   "       ) " &
                   " ) as t " &
                   " Order by t.orderno "
            ' One INSERT … SELECT writes the item's own row (orderno 0), then one row per raw
            ' material for its bomID (orderno 1). ORDER BY puts the item row first; orderno itself
            ' is not stored. Every row gets an empty transno, vatInc 'N' and bomClass 'FG'.
            ' Component rows take the item master's code, name, unit price and inventory unit, and
            ' the BOM line's unit and quantity. They get ItemsPerUnit 1 and zero discount, tax and
            ' totals. The b.bomID <> '0' condition means an item whose bomID defaulted to 0 adds
            ' no component rows.
            bp.RunSQL(vSQL, Session("dbName"))

        End If




    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a quoted MySQL literal. Convert.ToString turns Nothing into
    ''' an empty string, and turns numbers or session objects into their text form before escaping.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
