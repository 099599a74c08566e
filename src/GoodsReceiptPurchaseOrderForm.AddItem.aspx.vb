' Adds one goods-receipt line, or an item together with its component rows, to grpol for the
' transaction held in Session("grpotransNo"). AddItem first reads the vendor's tax group, price
' list and currency, then the item's price and units from that price list for the session branch,
' and derives tax and totals from txtExchangeRate. The dimension table decides which of five
' ocrCode columns get a value from a stored query in qfields, and those queries run as subqueries
' inside the INSERT. A Service document type writes a single row, and any other type writes an FG
' row plus one RM row per component. Every value reaches the SQL text through SqlText, so the
' vendor code box and the session keys must be set before the call.
Imports System.Web.UI
Imports MySql.Data.MySqlClient

Partial Class GoodsReceiptPurchaseOrderForm
    Inherits Page


    ''' <summary>
    ''' mItemcode is used both to look up the item and, trimmed and escaped, as the item code on the
    ''' inserted rows. Nothing is returned; the inserted rows are the whole result, and gvList is
    ''' not rebound here.
    ''' </summary>
    Sub AddItem(ByVal mItemcode As String)
        Dim strSQL As String = ""
        ' gP is a new BasePage used here only for its GetSQLQuery and RunSQL calls against the
        ' database named in Session("dbName").
        Dim gP As New BasePage
        Dim dtItem As New DataTable
        ' numinbuy starts at 1 so that an item code with no ITEM row still gives a multiplier of
        ' one; the item query also maps a NULL numinbuy to 1.
        Dim numinbuy As Double = 1.0
        Dim purchasingUOM As String = ""
        Dim inventoryUoM As String = ""
        Dim disc As Double = 0
        Dim vatCode As String = ""
        Dim VatStatus As String = ""
        Dim rate As Double = 0
        Dim taxAmountLocal As Double = 0
        ' CurrencyCode is never reassigned in this method, so the currencyCode column always
        ' receives "PHP". The vendor's currency goes to cboCurrency and from there into
        ' lineCurrency.
        Dim CurrencyCode As String = "PHP"
        Dim convertedTotal As Double = 0
        Dim LineTotalForeign As Double = 0
        Dim listname As String = ""
        Dim lineTotalLocal As Double = 0
        Dim UnitPriceLocal As Double = 0
        Dim itmnme As String = ""
        Dim itmsgrpcod As String = ""
        Dim isSalesBom As String = ""
        ' bomID is kept as text and placed, quoted, into the component query. A NULL bomID in ITEM
        ' comes back as 0.
        Dim bomID As String = ""
        Dim sbpData As New DataTable

        ' Tax group and price list come through left joins. A vendor with no tax group still
        ' returns a row with taxName 'L' and rate 0, and a vendor with no price list returns an
        ' empty listname.
        strSQL = "select  ifnull(c.ECVatGroup,'') as ECVatGroup, " & _
                 "         ifnull(t.name,'L') as taxName, " & _
                 "         ifnull(p.listname,'') as listname, " & _
                 "         ifnull(c.VatStatus,'') as VatStatus, " & _
                 "         ifnull(c.currencyCode,'PHP') as currencyCode, " & _
                 "         ifnull(t.rate,'0') as rate " & _
                 "From Vendor c " & _
                 "Left Join TaxGroup T on c.ECVatGroup = T.code " & _
                 "Left Join pricelist P on c.listnum=P.listnum " & _
                 "where c.code = '" & SqlText(Trim(txtVendorCode.Text)) & "' "

        sbpData = gP.GetSQLQuery(strSQL, Session("dbName"))

        ' If the code matches no vendor the loop is skipped: rate stays 0, vatCode, VatStatus and
        ' listname stay empty, and cboCurrency keeps its current choice. With several matches the
        ' last row wins.
        For Each r As Object In sbpData.Rows
            vatCode = r("ECVatGroup")
            rate = r("rate")
            VatStatus = r("VatStatus")
            listname = r("listname")
            ' Setting SelectedValue here makes the vendor's currency the one that the
            ' exchange-rate steps below test, replacing any earlier choice in the combo.
            cboCurrency.SelectedValue = r("currencyCode")
        Next

        ' The price join also filters on listname and Session("brcode"), so a price is found only
        ' for that list in that branch. Otherwise ifnull gives price 0 and the line is still
        ' inserted at zero.
        strSQL = "SELECT ifnull(p.price,0) as price, " & _
                 "       ifnull(i.itmnme,'') as itmnme, " & _
                 "       ifnull(i.purchasingUOM,'') as purchasingUOM, " & _
                 "       ifnull(i.inventoryUoM,'') as inventoryUoM, " & _
                 "        ifnull(i.numinbuy,1) as numinbuy, " & _
                 "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " & _
                 "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
                 "       ifnull(i.bomID,0) as bomID " & _
                 "FROM ITEM i " & _
                 "LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & SqlText(listname) & "' and p.brcode='" & SqlText(Session("brcode")) & "' " & _
                 "Where i.itmcode = '" & SqlText(mItemcode) & "'"

        dtItem = gP.GetSQLQuery(strSQL, Session("dbName"))

        ' One item row is expected per code. If several come back the last one supplies every
        ' value; if none, the line is still inserted with price 0 and a blank name and units.
        For Each r As Object In dtItem.Rows
            UnitPriceLocal = r("price")
            itmnme = r("itmnme")
            purchasingUOM = r("purchasingUOM")
            itmsgrpcod = r("itmsgrpcod")
            inventoryUoM = r("inventoryUoM")
            isSalesBom = r("isSalesBom")
            bomID = r("bomID")
            numinbuy = r("numinbuy")

            ' lineTotalLocal is the price times the units per purchase unit: price 50 with
            ' numinbuy 12 gives 600. This value is later written into the unitprice column, not
            ' the lineTotalLocal column.
            lineTotalLocal = UnitPriceLocal * numinbuy
        Next

        ' The rate is reset to 1 for a PHP vendor. Every conversion below multiplies by the value
        ' held in this box from this point.
        If cboCurrency.SelectedValue = "PHP" Then txtExchangeRate.Text = "1"

        If cboCurrency.SelectedValue <> "PHP" Then
            ' The numeric check has to come before the zero test, because comparing non-numeric
            ' text with 0 would raise a conversion error. Together the two tests turn blank text,
            ' other text and 0 into "1".
            If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
            If txtExchangeRate.Text = 0 Then txtExchangeRate.Text = "1"

            ' The rate text is converted implicitly for the multiplication: 600 at a rate of 56
            ' gives lineTotalLocal 33600.
            lineTotalLocal = lineTotalLocal * txtExchangeRate.Text
        End If

        ' Only the exact value "Service" takes this branch and writes a single row without units.
        ' Every other document type goes to the Else branch and writes FG and RM rows.
        If cboDocType.SelectedValue = "Service" Then
            purchasingUOM = ""
            inventoryUoM = ""
            ' numinbuy is forced to 1 only after lineTotalLocal was computed. lineTotalLocal
            ' therefore still carries the item's own units per purchase unit, while the tax and
            ' totals below use 1.
            numinbuy = 1

            ' disc is fixed at 0 in both branches, so the "- disc" terms leave the base unchanged.
            disc = 0

            ' Tax applies only when the vendor's rate is positive and VatStatus is "L". For
            ' example, price 100, numinbuy 1 and rate 12 give taxAmountLocal 12. The base is the
            ' unconverted price, not lineTotalLocal.
            If rate > 0 And VatStatus = "L" Then
                taxAmountLocal = ((UnitPriceLocal * numinbuy) - disc) * (rate / 100)
            Else
                taxAmountLocal = 0
            End If

            ' LineTotalForeign is the gross in price-list terms; with the figures above it is 100
            ' + 12 = 112.
            LineTotalForeign = (UnitPriceLocal * numinbuy) - disc + taxAmountLocal

            ' convertedTotal scales that gross by the exchange rate, so 112 at a rate of 56 gives
            ' 6272, and at a rate of 1 it equals LineTotalForeign. convertedTotal is what the
            ' lineTotalLocal column receives.
            convertedTotal = LineTotalForeign * CDbl(txtExchangeRate.Text)

            ' Each dimN takes the dimActive text of its dimension row. The dimension table must
            ' hold rows named "Dimension 1" to "Dimension 5": a missing name leaves the string
            ' empty, and CDbl("") below raises an error.
            Dim dim1, dim2, dim3, dim4, dim5 As String

            dim1 = ""
            dim2 = ""
            dim3 = ""
            dim4 = ""
            dim5 = ""

            ' The starting value "''" is an SQL empty-string literal. A dimension without a stored
            ' query therefore still forms a valid IFNULL((''),'') in the INSERT and writes an
            ' empty code.
            Dim ocr1chk As String = "''"
            Dim ocr2chk As String = "''"
            Dim ocr3chk As String = "''"
            Dim ocr4chk As String = "''"
            Dim ocr5chk As String = "''"

            Dim oDT As New DataTable
            strSQL = "Select dimName, " & _
                            "      ifnull(dimActive,0) as dimActive, " & _
                            "      ifnull(DimDesc,'') as DimDesc " & _
                        "From dimension Order by dimcode "

            oDT = gP.GetSQLQuery(strSQL, Session("dbName"))

            ' Matching is on the exact dimName text, and other names are ignored. If a name
            ' appears twice, the row with the later dimcode wins because of the ORDER BY.
            For Each r As Object In oDT.Rows
                Select Case r("dimName")
                    Case Is = "Dimension 1"
                        dim1 = r("dimActive")
                    Case Is = "Dimension 2"
                        dim2 = r("dimActive")
                    Case Is = "Dimension 3"
                        dim3 = r("dimActive")
                    Case Is = "Dimension 4"
                        dim4 = r("dimActive")
                    Case Is = "Dimension 5"
                        dim5 = r("dimActive")
                End Select
            Next

            ' Only a dimActive of exactly 1 makes the stored query for this dimension load; any
            ' other number leaves the column empty.
            If CDbl(dim1) = 1 Then
                Dim qData As New DataTable
                ' moduleID 23 and the fieldName select the stored query for this column. The five
                ' blocks differ only in the fieldName they read and the variable they fill.
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                ' If no active qfields row matches, ocr1chk keeps its "''" default. With several
                ' rows, the last one is used.
                For Each r As Object In qData.Rows
                    ocr1chk = r("queryString")
                Next

                ' Each placeholder is replaced by the escaped bare value with no quotes added, so
                ' the stored query must supply its own quotes around @vendorCode, @itemCode and
                ' @usercd. Replace uses the default binary compare, so the placeholder case must
                ' match exactly.
                ocr1chk = Replace(ocr1chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr1chk = Replace(ocr1chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr1chk = Replace(ocr1chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr1chk = "''"
            End If

            ' Same steps as Dimension 1, feeding ocrCode2 from fieldName 'ocrCode2'. The three
            ' blocks that follow repeat this for columns 3 to 5.
            If CDbl(dim2) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode2' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr2chk = r("queryString")
                Next

                ocr2chk = Replace(ocr2chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr2chk = Replace(ocr2chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr2chk = Replace(ocr2chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr2chk = "''"
            End If

            If CDbl(dim3) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode3' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr3chk = r("queryString")
                Next

                ocr3chk = Replace(ocr3chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr3chk = Replace(ocr3chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr3chk = Replace(ocr3chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr3chk = "''"
            End If

            If CDbl(dim4) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode4' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr4chk = r("queryString")
                Next

                ocr4chk = Replace(ocr4chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr4chk = Replace(ocr4chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr4chk = Replace(ocr4chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr4chk = "''"
            End If

            If CDbl(dim5) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode5' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr5chk = r("queryString")
                Next

                ocr5chk = Replace(ocr5chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr5chk = Replace(ocr5chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr5chk = Replace(ocr5chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr5chk = "''"
            End If

            ' Example for serno: with 3 rows shown in gvList, the new line gets serno 4, so the
            ' grid must show every saved line for serno to stay in order. unitprice receives
            ' lineTotalLocal, lnstatus is written empty and qty is 1. Each IFNULL((query),'') runs
            ' the stored text as a scalar subquery, so that query must return at most one row and
            ' one column; no row or a NULL gives ''.
            strSQL = "Insert Into grpol ( transno, " & _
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
                                         " inventoryUOM, " & _
                                         " ItemsPerUnit, " & _
                                         " taxCode, " & _
                                         " taxAmount, " & _
                                         " lineTotalLocal, " & _
                                         " lineCurrency, " & _
                                         " lineTotalForeign, " & _
                                         " dtAdded, " & _
                                         " ocrCode, " & _
                                         " ocrCode2, " & _
                                         " ocrCode3, " & _
                                         " ocrCode4, " & _
                                         " ocrCode5 " & _
                                         " ) " & _
                                         "Values ( " & _
                                         " '" & SqlText(Session("grpotransNo")) & "', " & _
                                         " '" & SqlText(Session("brcode")) & "', " & _
                                         " '" & SqlText(Session("usercd")) & "', " & _
                                         " '" & gvList.Rows.Count + 1 & "', " & _
                                         " '" & SqlText(Trim(mItemcode)) & "', " & _
                                         " '" & SqlText(Trim(itmnme)) & "', " & _
                                                 " '" & lineTotalLocal & "', " & _
                                                 " '" & SqlText(CurrencyCode) & "', " & _
                                                 " '" & CDbl(txtExchangeRate.Text) & "', " & _
                                                 " '" & 1.0 & "', " & _
                                                 " '', " & _
                                                 " '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                                                 " '" & SqlText(Trim(UCase(purchasingUOM))) & "', " & _
                                                 " '" & disc & "', " & _
                                                 " '" & SqlText(inventoryUoM) & "', " & _
                                         " '" & numinbuy & "', " & _
                                         " '" & SqlText(vatCode) & "', " & _
                                         " '" & taxAmountLocal & "', " & _
                                         " '" & convertedTotal & "', " & _
                                         " '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                                         " '" & LineTotalForeign & "', " & _
                                         " now(), " & _
                                         " IFNULL((" & ocr1chk & "),''), " & _
                                         " IFNULL((" & ocr2chk & "),''), " & _
                                         " IFNULL((" & ocr3chk & "),''), " & _
                                         " IFNULL((" & ocr4chk & "),''), " & _
                                         " IFNULL((" & ocr5chk & "),'') " & _
                                         " ) "

            ' The statement runs once, and nothing in this method reloads the grid afterward, so
            ' the page must refresh it before the next serial number can count the new row.
            gP.RunSQL(strSQL, Session("dbName"))

        Else
            Dim rmDT As New DataTable
            disc = 0

            ' The tax rule matches the Service branch, but numinbuy here keeps the item's own
            ' value. Price 50, numinbuy 12 and rate 12 give tax 72 and LineTotalForeign 672.
            If rate > 0 And VatStatus = "L" Then
                taxAmountLocal = ((UnitPriceLocal * numinbuy) - disc) * (rate / 100)
            Else
                taxAmountLocal = 0
            End If

            LineTotalForeign = (UnitPriceLocal * numinbuy) - disc + taxAmountLocal

            ' With that LineTotalForeign of 672 and a rate of 1, convertedTotal is also 672; it
            ' goes into the FG row's lineTotalLocal column.
            convertedTotal = LineTotalForeign * CDbl(txtExchangeRate.Text)

            ' Dimension flags and stored queries are resolved exactly as in the Service branch.
            ' Any change to one copy needs the same change in the other to keep both kinds of line
            ' consistent.
            Dim dim1, dim2, dim3, dim4, dim5 As String

            dim1 = ""
            dim2 = ""
            dim3 = ""
            dim4 = ""
            dim5 = ""

            Dim ocr1chk As String = "''"
            Dim ocr2chk As String = "''"
            Dim ocr3chk As String = "''"
            Dim ocr4chk As String = "''"
            Dim ocr5chk As String = "''"

            Dim oDT As New DataTable
            strSQL = "Select dimName, " & _
                            "      ifnull(dimActive,0) as dimActive, " & _
                            "      ifnull(DimDesc,'') as DimDesc " & _
                        "From dimension Order by dimcode "

            oDT = gP.GetSQLQuery(strSQL, Session("dbName"))

            ' The same precondition applies here: each of the five dimension names must exist, or
            ' CDbl on the empty default below raises an error.
            For Each r As Object In oDT.Rows
                Select Case r("dimName")
                    Case Is = "Dimension 1"
                        dim1 = r("dimActive")
                    Case Is = "Dimension 2"
                        dim2 = r("dimActive")
                    Case Is = "Dimension 3"
                        dim3 = r("dimActive")
                    Case Is = "Dimension 4"
                        dim4 = r("dimActive")
                    Case Is = "Dimension 5"
                        dim5 = r("dimActive")
                End Select
            Next

            If CDbl(dim1) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr1chk = r("queryString")
                Next

                ocr1chk = Replace(ocr1chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr1chk = Replace(ocr1chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr1chk = Replace(ocr1chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr1chk = "''"
            End If

            If CDbl(dim2) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode2' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr2chk = r("queryString")
                Next

                ocr2chk = Replace(ocr2chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr2chk = Replace(ocr2chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr2chk = Replace(ocr2chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr2chk = "''"
            End If

            If CDbl(dim3) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode3' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr3chk = r("queryString")
                Next

                ocr3chk = Replace(ocr3chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr3chk = Replace(ocr3chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr3chk = Replace(ocr3chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr3chk = "''"
            End If

            If CDbl(dim4) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode4' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr4chk = r("queryString")
                Next

                ocr4chk = Replace(ocr4chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr4chk = Replace(ocr4chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr4chk = Replace(ocr4chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr4chk = "''"
            End If

            ' Whichever dimensions have a loaded query, the same five ocr expressions are reused
            ' in both SELECTs of the INSERT, so component rows get the same codes as the FG row.
            ' Any row-dependent result can come only from the stored query, not from the component
            ' itself.
            If CDbl(dim5) = 1 Then
                Dim qData As New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'    and fieldName = 'ocrCode5' "
                qData = gP.GetSQLQuery(strSQL, Session("dbName"))

                For Each r As Object In qData.Rows
                    ocr5chk = r("queryString")
                Next

                ocr5chk = Replace(ocr5chk, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocr5chk = Replace(ocr5chk, "@itemCode", SqlText(Trim(mItemcode)))
                ocr5chk = Replace(ocr5chk, "@usercd", SqlText(Trim(Session("usercd"))))
            Else
                ocr5chk = "''"
            End If

            ' One INSERT ... SELECT writes the whole bill. The first SELECT is the item itself as
            ' bomClass 'FG', carrying the price, tax and totals. The second SELECT adds one 'RM'
            ' row per bomrawmaterials row under bomID, with zero price, tax and totals, qty of 1.0
            ' times b.qty and ItemsPerUnit 1. For example, a component with b.qty 3 gets qty 3.
            ' UNION ALL keeps fully identical rows, so two component rows with the same item, UoM
            ' and qty stay two lines.
            strSQL = "Insert Into grpol ( transno, " & _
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
                                         " bomClass, " & _
                                         " discount, " & _
                                         " inventoryUOM, " & _
                                         " ItemsPerUnit, " & _
                                         " taxCode, " & _
                                         " taxAmount, " & _
                                         " lineTotalLocal, " & _
                                         " lineCurrency, " & _
                                         " lineTotalForeign, " & _
                                         " ocrCode, " & _
                                         " ocrCode2, " & _
                                         " ocrCode3, " & _
                                         " ocrCode4, " & _
                                         " ocrCode5 " & _
                                         " ) " & _
                                         "     ( " & _
                                         "     SELECT  " & _
                                         "       '" & SqlText(Session("grpotransNo")) & "', " & _
                                         "       '" & SqlText(Session("brcode")) & "', " & _
                                         "       '" & SqlText(Session("usercd")) & "', " & _
                                         "       '" & SqlText(Trim(mItemcode)) & "', " & _
                                         "       '" & SqlText(Trim(mItemcode)) & "', " & _
                                         "       '" & SqlText(Trim(itmnme)) & "', " & _
                                         "       '" & lineTotalLocal & "', " & _
                                         "       '" & SqlText(CurrencyCode) & "', " & _
                                         "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                         "       '" & 1.0 & "', " & _
                                         "       '', " & _
                                         "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                                         "       '" & SqlText(Trim(UCase(purchasingUOM))) & "', " & _
                                         "       now(), " & _
                                         "       '" & 0 & "', " & _
                                         "       '" & "FG" & "', " & _
                                         "       '" & disc & "', " & _
                                         "       '" & SqlText(inventoryUoM) & "', " & _
                                         "       '" & numinbuy & "', " & _
                                         "       '" & SqlText(vatCode) & "', " & _
                                         "       '" & taxAmountLocal & "', " & _
                                         "       '" & convertedTotal & "', " & _
                                         "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                                         "       '" & LineTotalForeign & "', " & _
                                         "       IFNULL((" & ocr1chk & "),''), " & _
                                         "       IFNULL((" & ocr2chk & "),''), " & _
                                         "       IFNULL((" & ocr3chk & "),''), " & _
                                         "       IFNULL((" & ocr4chk & "),''), " & _
                                         "       IFNULL((" & ocr5chk & "),'') " & _
                                         "   ) " & _
                                         "   UNION ALL " & _
                                         "   ( " & _
                                         "     SELECT  " & _
                                         "       '" & SqlText(Session("grpotransNo")) & "', " & _
                                         "       '" & SqlText(Session("brcode")) & "', " & _
                                         "       '" & SqlText(Session("usercd")) & "', " & _
                                         "       i.itmcode, " & _
                                         "       i.itmcode, " & _
                                         "       i.itmnme, " & _
                                         "       0, " & _
                                         "       '" & SqlText(CurrencyCode) & "', " & _
                                         "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                         "       (" & 1.0 & " * b.qty) , " & _
                                         "       '', " & _
                                         "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                                         "       b.UoM, " & _
                                         "       now(), " & _
                                         "       '" & 0 & "', " & _
                                         "       '" & "RM" & "', " & _
                                         "       '" & 0 & "', " & _
                                         "       i.inventoryUOM, " & _
                                         "       '" & 1 & "', " & _
                                         "       '" & SqlText(vatCode) & "', " & _
                                         "       0, " & _
                                         "       0 , " & _
                                         "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                                         "       0, " & _
                                         "       IFNULL((" & ocr1chk & "),''), " & _
                                         "       IFNULL((" & ocr2chk & "),''), " & _
                                         "       IFNULL((" & ocr3chk & "),''), " & _
                                         "       IFNULL((" & ocr4chk & "),''), " & _
                                         "       IFNULL((" & ocr5chk & "),'') " & _
                                         "     FROM bomrawmaterials b  " & _
                                         "     LEFT JOIN Item i on i.itmcode=b.itemcode  " & _
                                         "     Where b.bomID = '" & SqlText(bomID) & "'   " & _
                                         "   ) " & _
                                         "  "

            ' This branch runs for every non-Service type, whether or not isSalesBom is set. With
            ' no bomrawmaterials rows for bomID, only the FG row is written. Both SELECTs put an
            ' item code into serno (i.itmcode for components), and bomID is written as 0 on every
            ' row. The Item join is a left join, so a component with no Item row gets NULL code,
            ' name and inventory unit.
            gP.RunSQL(strSQL, Session("dbName"))

        End If

    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string before
    ''' MySqlHelper.EscapeString escapes quotes and backslashes. Session values and DataRow fields
    ''' can therefore be passed straight in. The result carries no surrounding quotes, which every
    ''' caller above adds itself.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

End Class
