Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Adds one line for mItemcode to the sales order in txtTransNo. Service documents get a single
    ''' zero-priced line. Other documents get the item line, followed by its bill-of-materials
    ''' component lines when the item has a bomID other than 0. Each insert runs as one statement.
    ''' </summary>
    Public Sub AddItem(mItemcode As String)
        ' The same string is reused for each lookup and then for the final INSERT, so each
        ' assignment replaces the previous SQL text completely.
        Dim sqlStr As String = ""
        ' This one helper instance runs every query and the INSERT below, each against the
        ' database named in Session("dbName").
        Dim bp As New BasePage
        ' Holds the item lookup result. It is filled only for non-Service documents and stays
        ' empty for Service lines.
        Dim dtHeader As New DataTable
        ' Used as quantity and items per unit when no item row is read.
        Dim stck As Double = 1
        ' Sales unit of measure, written to UoMCode after upper-casing. It stays empty for Service
        ' lines or when no item row is found.
        Dim uomCd As String = ""
        ' Inventory unit of measure, written to inventoryUOM on the parent line. BOM component
        ' rows take theirs from the item table instead.
        Dim invUoMCd As String = ""
        ' Price per inventory unit from the customer's price list. It is 0 when the item has no
        ' price-list row, and for Service lines.
        Dim unitPrice As Double = 0
        ' Declared 0 and set to 0 again in both branches, so the discount column and every tax
        ' base below use a discount of 0.
        Dim disc As Double = 0
        Dim taxCode As String = ""
        Dim vatStatus As String = ""
        ' The tax rate as a percentage: 12 means 12%. It stays 0 when the customer has no tax
        ' group, which switches tax off below.
        Dim fixTaxRate As Double = 0
        ' Tax for one line in local currency. It is computed only for the parent or Service line;
        ' BOM component rows are written with 0.
        Dim fixTaxAmt As Double = 0
        ' The local currency; only other currencies trigger conversion below.
        Dim cur As String = "PHP"
        ' Line total in local currency, before any exchange-rate conversion.
        Dim lineTot As Double = 0
        ' lineTot multiplied by the exchange-rate box. This is done for PHP too, so a PHP line
        ' with rate 1 gets the same value as lineTot.
        Dim lineTotFC As Double = 0
        ' Name of the customer's price list. It is empty when the customer has none, and then the
        ' price join matches no row.
        Dim priceList As String = ""
        ' Price for one sales unit, converted to the selected currency when that currency is not
        ' PHP. This value is written to the unitprice column.
        Dim unitPriceFC As Double = 0
        ' Never assigned after this line, so discountamount is written as 0 on every line this
        ' method inserts.
        Dim dfDisAmt As Double = 0
        Dim itmsGrpCod As String = ""
        Dim isSalesBom As String = ""
        ' Item BOM identifier kept as text. "0" means no bill of materials, and the component
        ' query excludes bomID '0'.
        Dim bomid As String = ""
        ' Starts from the VAT-inclusive combo; a VAT03 customer group overrides it to "Y" below.
        ' "Y" selects the tax-inclusive formulas.
        Dim defVatInc As String = cboDefVatInc.SelectedValue
        ' Holds the item name from the item lookup and is written to the itemnm column. It stays
        ' empty for Service lines.
        Dim udGrHdr = ""
        Dim dtDefGrs As New DataTable
        ' Warranty template code from the item row, written to WarrntTmpl. It stays empty for
        ' Service lines.
        Dim warrntTmp As String = ""

        ' The LEFT JOINs keep a customer row even without a tax group or price list. The ifnull
        ' defaults give rate 0 and an empty price list then, so no tax is charged and no
        ' price-list price matches. An unknown customer code returns no rows and leaves the
        ' defaults.
        sqlStr = "select  ifnull(c.ECVatGroup,'') as ECVatGroup, " & _
                 "         ifnull(t.name,'L') as taxName, " & _
                 "         ifnull(p.listname,'') as listname, " & _
                 "         ifnull(c.VatStatus,'') as VatStatus, " & _
                 "         ifnull(t.rate,'0') as rate " & _
                 "From Customer c " & _
                 "Left Join TaxGroup T on c.ECVatGroup = T.code " & _
                 "Left Join pricelist P on c.listnum=P.listnum " & _
                  "where c.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "' "
        ' Must run before the item query, because the priceList it yields is part of that query's
        ' price join.
        dtDefGrs = bp.GetSQLQuery(sqlStr, Session("dbName"))
        ' If more than one row comes back, the last one's values stay.
        For Each dRow As Object In dtDefGrs.Rows
            ' This tax group code is written to the taxCode column of the parent line and of every
            ' BOM component line.
            taxCode = dRow("ECVatGroup")
            ' The rate is selected through ifnull as text and converted here. A missing tax group
            ' gives 0, so no tax is computed.
            fixTaxRate = CDbl(dRow("rate"))
            ' Compared later with exactly "L". Any other value, including empty, gives a tax of 0
            ' even when the rate is positive.
            vatStatus = CStr(dRow("VatStatus"))
            priceList = dRow("listname")

            ' The comparison ignores case, so "vat03" also forces VAT-inclusive pricing whatever
            ' the combo holds.
            If UCase(taxCode) = "VAT03" Then
                defVatInc = "Y"
            End If
        Next

        ' Service lines do not look up the item, so price, units and BOM fields are blank or zero
        ' and the quantity per unit is 1.
        If cboDocType.SelectedValue = "Service" Then
            unitPrice = 0
            udGrHdr = ""
            uomCd = ""
            itmsGrpCod = ""
            invUoMCd = ""
            isSalesBom = "FG"
            bomid = CStr(0)
            ' Keeps the quantity and items-per-unit columns at 1 for the single Service line.
            stck = 1
            unitPriceFC = 0
        Else

            ' The LEFT JOIN to prclst matches on the customer's price list and the session branch,
            ' so an item with no price there still returns a row with price 0. Inactive or unknown
            ' items return no rows and the defaults above stay.
            sqlStr = "SELECT ifnull(p.price,0) as price, " & _
                       "       ifnull(i.itmnme,'') as itmnme, " & _
                       "       ifnull(i.salesUOM,'') as salesUOM, " & _
                       "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " & _
                       "       ifnull(i.numinsales,1) as numinsales, " & _
                       "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " & _
                       "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
                       "       ifnull(i.bomID,0) as bomID, " & _
                       "       ifnull(i.WarrntTmpl,'') as WarrntTmpl" & _
                   " FROM ITEM i " & _
                   "LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & SqlText(priceList) & "' and p.brcode='" & SqlText(Session("brcode")) & "' " & _
                   "Where i.itmcode = '" & SqlText(mItemcode) & "' and i.isactive=1 "
            ' Only active items are returned. If there is no row, every price and unit field keeps
            ' its declared default and stck stays 1.
            dtHeader = bp.GetSQLQuery(sqlStr, Session("dbName"))

            ' If several rows come back, the last row's values stay.
            For Each dRow As Object In dtHeader.Rows
                ' Stays a per-inventory-unit price; the tax formulas below multiply it by stck
                ' again to get the gross for one sales unit.
                unitPrice = dRow("price")
                udGrHdr = dRow("itmnme")
                ' Sales UoM from the item master; it is upper-cased only when written to the line.
                uomCd = dRow("salesUOM")
                itmsGrpCod = dRow("itmsgrpcod")
                invUoMCd = dRow("inventoryUoM")
                isSalesBom = dRow("isSalesBom")
                ' ifnull turns a missing BOM into 0, which the component SELECT filters out with
                ' b.bomID <> '0'.
                bomid = dRow("bomID")
                ' Only a null becomes 1 through ifnull; any stored value is used as it is, both as
                ' the multiplier and as ItemsPerUnit.
                stck = dRow("numinsales")
                warrntTmp = dRow("WarrntTmpl")
                ' The stored price is per inventory unit and is scaled to one sales unit. A price
                ' of 50 with numinsales 12 gives 600.
                unitPriceFC = unitPrice * stck
            Next
        End If


        ' Only non-PHP currencies convert the unit price. A blank or non-numeric rate is written
        ' back to the box as 1 before use, and for a non-PHP currency a zero rate too.
        If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
        ' Only here does cur change from "PHP". For PHP the unit price stays unconverted, but
        ' lineTotFC is still multiplied by the rate below.
        If cboCurrency.SelectedValue <> "PHP" Then
            ' Written to currencyCode. The lineCurrency column takes the combo value directly, so
            ' both columns hold the same code in this case.
            cur = cboCurrency.SelectedValue
            ' For PHP a rate of 0 typed in the box is kept, so lineTotFC comes out 0 for such a
            ' line.
            If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"
            ' Only the unit price is converted here. A price of 600 per sales unit at rate 2
            ' becomes 1200, while lineTot below stays in local currency.
            unitPriceFC = unitPriceFC * CDbl(txtExchangeRate.Text)
        End If

        ' The document type is tested again because the Service and item paths build different
        ' INSERT statements.
        If cboDocType.SelectedValue = "Service" Then
            uomCd = ""
            invUoMCd = ""
            stck = 1
            ' With disc 0 the tax base is simply unitPrice times stck.
            disc = 0
            ' Tax is only computed when the customer's group has a positive rate and VatStatus is
            ' exactly "L"; otherwise it is 0. With VAT included, tax is taken out of the gross:
            ' 112 at 12% gives 112 - 112/1.12 = 12. With VAT excluded, it is added on top: 100 at
            ' 12% gives 12. In this branch unitPrice is 0, so tax and totals come out 0.
            If fixTaxRate > 0 And vatStatus = "L" Then
                If UCase(defVatInc) = "Y" Then
                    fixTaxAmt = (unitPrice * stck) - (disc) - ((unitPrice * stck) - (disc)) / (1 + (fixTaxRate / 100))
                Else
                    fixTaxAmt = ((unitPrice * stck) - (disc)) * (fixTaxRate / 100)
                End If
            Else
                ' Reached when the rate is 0 or VatStatus is not exactly "L". The line then
                ' carries no tax in either VAT mode.
                fixTaxAmt = 0
            End If
            ' VAT-inclusive lines keep the gross as the total because it already holds the tax.
            ' Exclusive lines add the tax, so 100 at 12% gives 112.
            If UCase(defVatInc) = "Y" Then
                lineTot = ((unitPrice * stck) - (disc))
            Else
                lineTot = ((unitPrice * stck) - (disc)) + fixTaxAmt
            End If
            ' The total is multiplied by the rate box in every currency. A total of 112 with rate
            ' 2 gives 224.
            lineTotFC = lineTot * CDbl(txtExchangeRate.Text)

            'Get Dimension'
            Dim sDim1 As String = ""
            Dim sDim2 As String = ""
            Dim sDim3 As String = ""
            Dim sDim4 As String = ""
            Dim sDim5 As String = ""
            ' These hold SQL text, not values: '' is an SQL empty-string literal, so an inactive
            ' dimension inserts ''.
            Dim ocrCode As String = "''"
            Dim ocrCode2 As String = "''"
            Dim ocrCode3 As String = "''"
            Dim ocrCode4 As String = "''"
            Dim ocrCode5 As String = "''"
            ' Holds every dimension definition row. Only the five fixed names below are used from
            ' it.
            Dim dtDim As New DataTable
            ' Only rows named exactly "Dimension 1" to "Dimension 5" are read; rows with other
            ' names are skipped. dimActive arrives as text and is compared numerically with 1
            ' below.
            sqlStr = "Select dimName, " & _
                     "       ifnull(dimActive,0) as dimActive, " & _
                     "       ifnull(DimDesc,'') as DimDesc " & _
                     "From dimension Order by dimcode "
            ' The rows are read in dimcode order. If two rows share a dimension name, the later
            ' one's dimActive wins.
            dtDim = bp.GetSQLQuery(sqlStr, Session("dbName"))
            For Each dRow As Object In dtDim.Rows
                ' The string match is exact, so "dimension 1" or extra spaces leave that
                ' dimension's flag empty.
                Select Case dRow("dimName")
                    Case "Dimension 1"
                        ' dimActive holds the text of the column value, for example "1" or "0",
                        ' and the If below converts it for the numeric test.
                        sDim1 = dRow("dimActive")
                    Case "Dimension 2"
                        sDim2 = dRow("dimActive")
                    Case "Dimension 3"
                        sDim3 = dRow("dimActive")
                    Case "Dimension 4"
                        sDim4 = dRow("dimActive")
                    Case "Dimension 5"
                        sDim5 = dRow("dimActive")
                End Select
            Next

            'Dimension1
            If sDim1 = 1 Then
                ' Holds the active qfields rows for this dimension's column.
                Dim dtColFld As New DataTable
                ' The stored queryString is embedded unchanged as a subquery in the INSERT,
                ' wrapped in IFNULL((...),''). It must return a single value, and a null result is
                ' stored as ''. If several active rows match, the last one read wins. If none
                ' match, ocrCode keeps the literal '' set above.
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode' "
                ' Rows are filtered by the SalesOrder module id and field name 'ocrCode', so each
                ' dimension column has its own stored query.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ' Replaces the '' default with the stored SQL text. The text is not checked
                    ' here; it runs only inside the INSERT.
                    ocrCode = dRow("queryString")
                Next
                ' SqlText only escapes these values, so the stored query must put its own quotes
                ' around each placeholder.
                ocrCode = Replace(ocrCode, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ' The item code is always the item being added, so the subquery is resolved for
                ' this item.
                ocrCode = Replace(ocrCode, "@itemCode", Trim(SqlText(mItemcode)))
                ' Replace is case-sensitive here, so a placeholder written with different capitals
                ' is left in the SQL unchanged.
                ocrCode = Replace(ocrCode, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Resets to the SQL empty literal so the INSERT's IFNULL((''),'') stores an empty
                ' string for an inactive dimension.
                ocrCode = "''"
            End If
            'Dimension2
            If sDim2 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode2' "
                ' Same lookup as for Dimension 1, using field name 'ocrCode2'. Its result fills
                ' the ocrCode2 column.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode2 = dRow("queryString")
                Next
                ocrCode2 = Replace(ocrCode2, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode2 = Replace(ocrCode2, "@itemCode", Trim(SqlText(mItemcode)))
                ' After these replacements the text is pasted into the INSERT unchanged, so any
                ' quoting it needs must come from the stored query.
                ocrCode2 = Replace(ocrCode2, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive or unlisted Dimension 2 stores an empty ocrCode2.
                ocrCode2 = "''"
            End If
            'Dimension3
            If sDim3 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode3' "
                ' Queries qfields for field name 'ocrCode3'; if several active rows match, the
                ' last one read wins.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode3 = dRow("queryString")
                Next
                ocrCode3 = Replace(ocrCode3, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode3 = Replace(ocrCode3, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCode3 = Replace(ocrCode3, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive Dimension 3 stores an empty ocrCode3.
                ocrCode3 = "''"
            End If
            'Dimension4
            If sDim4 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode4' "
                ' Queries qfields for field name 'ocrCode4', filling the ocrCode4 column in the
                ' same way.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode4 = dRow("queryString")
                Next
                ocrCode4 = Replace(ocrCode4, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode4 = Replace(ocrCode4, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCode4 = Replace(ocrCode4, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive Dimension 4 stores an empty ocrCode4.
                ocrCode4 = "''"
            End If
            'Dimension5
            If sDim5 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode5' "
                ' Queries qfields for field name 'ocrCode5', the last of the five dimension
                ' columns.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode5 = dRow("queryString")
                Next
                ocrCode5 = Replace(ocrCode5, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode5 = Replace(ocrCode5, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCode5 = Replace(ocrCode5, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive Dimension 5 stores an empty ocrCode5.
                ocrCode5 = "''"
            End If


            ' serno and itemcd both take the item code. qty and ItemsPerUnit both take stck, which
            ' is 1 here.
            sqlStr = "Insert Into salesOrderl ( " & _
                          "transno, " & _
                          " brcode, " & _
                          " usercd, " & _
                          " serno, " & _
                          " itemcd, " & _
                          " itemnm, " & _
                          " unitprice, " & _
                          " currencyCode, " & _
                          " exchangeRate, " & _
                          " qty, " & _
                          " lnstatus, " & _
                          " wrhse, " & _
                          " UoMCode, " & _
                          " discount, " & _
                          " discountamount, " & _
                          " inventoryUOM, " & _
                          " ItemsPerUnit, " & _
                          " taxCode, " & _
                          " taxAmount, " & _
                          " lineTotalLocal, " & _
                          " lineCurrency, " & _
                          " lineTotalForeign, " & _
                          " vatinc, " & _
                          " WarrntTmpl, " & _
                          " dtAdded, " & _
                          " ocrCode, " & _
                          " ocrCode2, " & _
                          " ocrCode3, " & _
                          " ocrCode4, " & _
                          " ocrCode5 " & _
                          " ) Values ( " & _
                          " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                          " '" & SqlText(Session("brcode")) & "', " & _
                          " '" & SqlText(Session("usercd")) & "', " & _
                          " '" & SqlText(Trim(mItemcode)) & "', " & _
                          "  '" & SqlText(Trim(mItemcode)) & "', " & _
                          "  '" & SqlText(Trim(udGrHdr)) & "', " & _
                          "  '" & unitPriceFC & "', " & _
                          "  '" & SqlText(cur) & "', " & _
                         "  '" & CDbl(txtExchangeRate.Text) & "', " & _
                          "  '" & CStr(stck) & "', " & _
                          "  '', " & _
                          "  '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                          "  '" & SqlText(Trim(UCase(uomCd))) & "', " & _
                          "  '" & CStr(disc) & "', " & _
                          "  '" & CStr(dfDisAmt) & "', " & _
                          "  '" & SqlText(invUoMCd) & "', " & _
                          "  '" & CStr(stck) & "', " & _
                          "  '" & SqlText(taxCode) & "', " & _
                          "  '" & CStr(fixTaxAmt) & "', " & _
                          "  '" & CStr(lineTot) & "', " & _
                          "  '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                          "  '" & CStr(lineTotFC) & "', " & _
                          "  '" & defVatInc & "', " & _
                          "  '" & SqlText(warrntTmp) & "', " & _
                          " now(), " & _
                          " IFNULL((" & ocrCode & "),''), " & _
                          " IFNULL((" & ocrCode2 & "),''), " & _
                          " IFNULL((" & ocrCode3 & "),''), " & _
                          " IFNULL((" & ocrCode4 & "),''), " & _
                          " IFNULL((" & ocrCode5 & "),'') " & _
                        " ) "
            ' Nothing is written for the line until this single statement runs.
            bp.RunSQL(sqlStr, Session("dbName"))
        Else
            ' Same tax and total rules as the Service branch. Here unitPrice is the price-list
            ' price and stck is numinsales, so the gross is the price for one sales unit.
            Dim dtLines As New DataTable
            ' Only the parent row uses the tax and totals computed here. Component rows are
            ' written with tax 0 and totals 0, quantity b.qty and the price from the item table.
            disc = 0
            ' Same condition as the Service branch: a positive rate and VatStatus exactly "L".
            If fixTaxRate > 0 And vatStatus = "L" Then
                If UCase(defVatInc) = "Y" Then
                    ' Tax-inclusive example: price 50 with numinsales 12 gives a gross of 600; at
                    ' 12% the tax is 600 - 600/1.12, about 64.29, and the total stays 600.
                    fixTaxAmt = (unitPrice * stck) - (disc) - ((unitPrice * stck) - (disc)) / (1 + (fixTaxRate / 100))
                Else
                    ' Tax-exclusive example: a gross of 600 at 12% gives a tax of 72.
                    fixTaxAmt = ((unitPrice * stck) - (disc)) * (fixTaxRate / 100)
                End If
            Else
                ' No tax on the parent line. Component rows get 0 tax in every case.
                fixTaxAmt = 0
            End If
            ' Inclusive pricing keeps the gross as the total because the tax is already inside it.
            If UCase(defVatInc) = "Y" Then
                lineTot = ((unitPrice * stck) - (disc))
            Else
                ' Exclusive example: 600 plus 72 gives a lineTotalLocal of 672.
                lineTot = ((unitPrice * stck) - (disc)) + fixTaxAmt
            End If
            ' Continuing the example, 672 at rate 2 gives a lineTotalForeign of 1344. The rate box
            ' was already forced numeric above.
            lineTotFC = lineTot * CDbl(txtExchangeRate.Text)

            'Get Dimension'
            Dim sDim1 As String = ""
            Dim sDim2 As String = ""
            Dim sDim3 As String = ""
            Dim sDim4 As String = ""
            Dim sDim5 As String = ""
            ' As in the Service branch, these hold SQL text; '' is the literal inserted when a
            ' dimension is inactive.
            Dim ocrCode As String = "''"
            Dim ocrCode2 As String = "''"
            Dim ocrCode3 As String = "''"
            Dim ocrCode4 As String = "''"
            Dim ocrCode5 As String = "''"
            ' Holds the dimension definitions again for this branch, read the same way as in the
            ' Service branch.
            Dim dtDim As New DataTable
            ' Same dimension lookup as the Service branch. These values feed both the parent row
            ' and every component row.
            sqlStr = "Select dimName, " & _
                     "       ifnull(dimActive,0) as dimActive, " & _
                     "       ifnull(DimDesc,'') as DimDesc " & _
                     "From dimension Order by dimcode "
            ' This query is repeated on every call; nothing is cached between calls.
            dtDim = bp.GetSQLQuery(sqlStr, Session("dbName"))
            For Each dRow As Object In dtDim.Rows
                ' Exact, case-sensitive name match, as in the Service branch.
                Select Case dRow("dimName")
                    Case "Dimension 1"
                        sDim1 = dRow("dimActive")
                    Case "Dimension 2"
                        sDim2 = dRow("dimActive")
                    Case "Dimension 3"
                        sDim3 = dRow("dimActive")
                    Case "Dimension 4"
                        sDim4 = dRow("dimActive")
                    Case "Dimension 5"
                        sDim5 = dRow("dimActive")
                End Select
            Next

            'Dimension1
            If sDim1 = 1 Then
                ' Holds the stored query for Dimension 1 in this branch.
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode' "
                ' Same qfields lookup as the Service branch, so Service and item lines use the
                ' same configured query.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ' If several active rows match, the last one read wins.
                    ocrCode = dRow("queryString")
                Next
                ocrCode = Replace(ocrCode, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ' Replaced with the parent item code, so each component row's subquery is
                ' evaluated for the parent item, not for the component.
                ocrCode = Replace(ocrCode, "@itemCode", Trim(SqlText(mItemcode)))
                ' The user code comes from the session, the same value written to the usercd
                ' column.
                ocrCode = Replace(ocrCode, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' An inactive dimension stores an empty string on the parent row and on every
                ' component row.
                ocrCode = "''"
            End If
            'Dimension2
            If sDim2 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode2' "
                ' Uses field name 'ocrCode2', the same as the Service branch.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode2 = dRow("queryString")
                Next
                ocrCode2 = Replace(ocrCode2, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode2 = Replace(ocrCode2, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCode2 = Replace(ocrCode2, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive Dimension 2 stores an empty string.
                ocrCode2 = "''"
            End If
            'Dimension3
            If sDim3 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode3' "
                ' Uses field name 'ocrCode3'.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode3 = dRow("queryString")
                Next
                ocrCode3 = Replace(ocrCode3, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode3 = Replace(ocrCode3, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCode3 = Replace(ocrCode3, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive Dimension 3 stores an empty string.
                ocrCode3 = "''"
            End If
            'Dimension4
            If sDim4 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode4' "
                ' Uses field name 'ocrCode4'.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode4 = dRow("queryString")
                Next
                ocrCode4 = Replace(ocrCode4, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode4 = Replace(ocrCode4, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCode4 = Replace(ocrCode4, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive Dimension 4 stores an empty string.
                ocrCode4 = "''"
            End If
            'Dimension5
            If sDim5 = 1 Then
                Dim dtColFld As New DataTable
                sqlStr = "SELECT queryString From qfields " & _
                         "Where isActive=1 and moduleID = '" & CStr(Modules.SalesOrder) & "' " & _
                         "   and fieldName = 'ocrCode5' "
                ' Uses field name 'ocrCode5'.
                dtColFld = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dRow As Object In dtColFld.Rows
                    ocrCode5 = dRow("queryString")
                Next
                ocrCode5 = Replace(ocrCode5, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrCode5 = Replace(ocrCode5, "@itemCode", Trim(SqlText(mItemcode)))
                ' This is the last substitution before the text is embedded twice in the INSERT,
                ' once for the parent SELECT and once for the component SELECT.
                ocrCode5 = Replace(ocrCode5, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ' Inactive Dimension 5 stores an empty string on every row.
                ocrCode5 = "''"
            End If

            ' The header line and its components go in one INSERT ... SELECT over a UNION. Both
            ' halves must list the same columns in the same order. The extra orderno column is
            ' only used for sorting and is not inserted. UNION ALL keeps component rows that are
            ' identical in every column.
            sqlStr = "Insert Into salesOrderl ( " & _
                                           "transno, " & _
                                           " brcode, " & _
                                           " usercd, " & _
                                           " serno, " & _
                                           " itemcd, " & _
                                           " itemnm, " & _
                                           " unitprice, " & _
                                           " currencyCode, " & _
                                           " exchangeRate, " & _
                                           " qty, " & _
                                           " lnstatus, " & _
                                           " wrhse, " & _
                                           " UoMCode, " & _
                                           " dtAdded, " & _
                                           " bomID, " & _
                                           " bomClass,  " & _
                                           " discount, " & _
                                           " discountamount, " & _
                                           " inventoryUOM, " & _
                                           " ItemsPerUnit, " & _
                                           " taxCode, " & _
                                           " taxAmount, " & _
                                           " lineTotalLocal, " & _
                                           " lineCurrency, " & _
                                           " lineTotalForeign, " & _
                                           " WarrntTmpl," & _
                                           " vatInc, " & _
                                           " ocrCode, " & _
                                           " ocrCode2, " & _
                                           " ocrCode3, " & _
                                           " ocrCode4, " & _
                                           " ocrCode5 " & _
                                           " ) " & _
                                             " SELECT   " & _
                                             "  transno,   " & _
                                             "  brcode,   " & _
                                             "  usercd,   " & _
                                             "  serno,   " & _
                                             "  itemcd,   " & _
                                             "  itemnm,   " & _
                                             "  unitprice,   " & _
                                             "  currencyCode,   " & _
                                             "  exchangeRate,   " & _
                                             "  qty,   " & _
                                             "  lnstatus,   " & _
                                             "  wrhse,   " & _
                                             "  UoMCode,   " & _
                                             "  dtAdded,   " & _
                                             "  bomID,   " & _
                                             "  bomClass,   " & _
                                             "  discount,   " & _
                                             "  discountamount,   " & _
                                             "  inventoryUOM,   " & _
                                             "  ItemsPerUnit,   " & _
                                             "  taxCode,   " & _
                                             "  taxAmount,   " & _
                                             "  lineTotalLocal,   " & _
                                             "  lineCurrency,   " & _
                                             "  lineTotalForeign,   " & _
                                             "  WarrntTmpl,   " & _
                                             "  vatInc,   " & _
                                             "  ocrCode,   " & _
                                             "  ocrCode2,   " & _
                                             "  ocrCode3,   " & _
                                             "  ocrCode4,   " & _
                                             "  ocrCode5  " & _
                                             "From  " & _
                                             "  (" & _
                                             "      (" & _
                                             "         SELECT " & _
                                             "           '" & SqlText(Trim(txtTransNo.Text)) & "' as transno," & _
                                             "           '" & SqlText(Session("brcode")) & "' as brcode, " & _
                                             "           '" & SqlText(Session("usercd")) & "' as usercd, " & _
                                             "           '" & SqlText(Trim(mItemcode)) & "' as serno, " & _
                                             "           '" & SqlText(Trim(mItemcode)) & "' as itemcd, " & _
                                             "           '" & SqlText(Trim(udGrHdr)) & "' as itemnm, " & _
                                             "           '" & CStr(unitPriceFC) & "' as unitprice, " & _
                                             "           '" & SqlText(cur) & "' as currencyCode, " & _
                                             "           '" & CStr(CDbl(txtExchangeRate.Text)) & "' as exchangeRate, " & _
                                             "           '" & CStr(1) & "' as qty, " & _
                                             "           '' as lnstatus, " & _
                                             "           '" & SqlText(cboWarehouse.SelectedValue) & "' as wrhse, " & _
                                             "           '" & SqlText(Trim(UCase(uomCd))) & "' as UoMCode, " & _
                                             "           now() as dtAdded, " & _
                                             "           '" & SqlText(bomid) & "' as bomID, " & _
                                             "           'FG' as bomClass, " & _
                                             "           '" & CStr(disc) & "' as discount, " & _
                                             "           '" & CStr(dfDisAmt) & "' as discountamount, " & _
                                             "           '" & SqlText(invUoMCd) & "' as inventoryUOM, " & _
                                             "           '" & CStr(stck) & "' as ItemsPerUnit, " & _
                                             "           '" & SqlText(taxCode) & "' as taxCode, " & _
                                             "           '" & CStr(fixTaxAmt) & "' as taxAmount, " & _
                                             "           '" & CStr(lineTot) & "' as lineTotalLocal, " & _
                                             "           '" & SqlText(cboCurrency.SelectedValue) & "' as lineCurrency, " & _
                                             "           '" & CStr(lineTotFC) & "' as lineTotalForeign, " & _
                                             "           '" & SqlText(warrntTmp) & "' as WarrntTmpl, " & _
                                             "           '" & SqlText(cboDefVatInc.SelectedValue) & "' as vatInc, " & _
                                             "           IFNULL((" & ocrCode & "),'') as ocrCode, " & _
                                             "           IFNULL((" & ocrCode2 & "),'') as ocrCode2, " & _
                                             "           IFNULL((" & ocrCode3 & "),'') as ocrCode3, " & _
                                             "           IFNULL((" & ocrCode4 & "),'') as ocrCode4, " & _
                                             "           IFNULL((" & ocrCode5 & "),'') as ocrCode5, " & _
                                             "           0 as orderno " & _
                                             "       ) " & _
                                             "       UNION ALL " & _
                                             "       ( " & _
                                             "         SELECT  " & _
                                             "           '" & SqlText(Trim(txtTransNo.Text)) & "' as transno, " & _
                                             "           '" & SqlText(Session("brcode")) & "' as brcode, " & _
                                             "           '" & SqlText(Session("usercd")) & "' as usercd, " & _
                                             "           i.itmcode as serno, " & _
                                             "           i.itmcode as itemcd, " & _
                                             "           i.itmnme as itemnm, " & _
                                             "           i.unitprice as unitprice, " & _
                                             "           '" & SqlText(cur) & "' as currencyCode, " & _
                                             "           '" & CStr(CDbl(txtExchangeRate.Text)) & "' as exchangeRate, " & _
                                             "           (" & CStr(1) & " * b.qty) as qty, " & _
                                             "           '' as lnstatus, " & _
                                             "           '" & SqlText(cboWarehouse.SelectedValue) & "' as wrhse, " & _
                                             "           b.UoM as UoMCode, " & _
                                             "           now() as dtAdded, " & _
                                             "           '" & SqlText(bomid) & "' as bomID, " & _
                                             "           'FG' as bomClass, " & _
                                             "           '" & CStr(0) & "' as discount, " & _
                                             "           '" & CStr(0) & "' as discountamount, " & _
                                             "           i.inventoryUOM as inventoryUOM, " & _
                                             "           '" & CStr(1) & "' as ItemsPerUnit, " & _
                                             "           '" & SqlText(taxCode) & "' as taxCode, " & _
                                             "           0 as taxAmount, " & _
                                             "           0 as lineTotalLocal, " & _
                                             "           '" & SqlText(cboCurrency.SelectedValue) & "' as lineCurrency, " & _
                                             "           0 as lineTotalForeign, " & _
                                             "           '" & SqlText(warrntTmp) & "' as WarrntTmpl, " & _
                                             "           '" & SqlText(cboDefVatInc.SelectedValue) & "' as vatInc, " & _
                                             "           IFNULL((" & ocrCode & "),'') as ocrCode, " & _
                                             "           IFNULL((" & ocrCode2 & "),'') as ocrCode2, " & _
                                             "           IFNULL((" & ocrCode3 & "),'') as ocrCode3, " & _
                                             "           IFNULL((" & ocrCode4 & "),'') as ocrCode4, " & _
                                             "           IFNULL((" & ocrCode5 & "),'') as ocrCode5, " & _
                                             "           1 as orderno " & _
                                             "         FROM bomrawmaterials b  " & _
                                             "         LEFT JOIN Item i on i.itmcode=b.itemcode  " & _
                                             "         Where b.bomID = '" & SqlText(bomid) & "' and b.bomID <> '0'  " & _
                                             "       ) " & _
                                             " ) as t " & _
                                             " Order by t.orderno "
            ' Parent and component lines are written in this one statement.
            bp.RunSQL(sqlStr, Session("dbName"))
        End If
    End Sub

    ''' <summary>
    ''' Returns an escaped string without surrounding quotes, so every caller wraps the result in
    ''' quotes itself. Nothing and DBNull become "", which is stored as an empty string.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        ' Checked before CStr, because CStr on DBNull would throw. A null session value therefore
        ' becomes an empty quoted string.
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        ' EscapeString escapes characters such as quotes and backslashes for MySQL string
        ' literals. It adds no quotes itself, and numbers become text through CStr first.
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

End Class
