' Adds a chosen item as a new line on the return document by writing rows into the returnl table.
' AddItem first reads the customer's tax group, rate, VAT status and price list, then the item's
' list price and units. It converts the price when the selected currency is not PHP and computes
' tax and line totals. A Service document writes one line numbered after the grid's current rows;
' any other document type writes a finished-goods line plus one raw-material line per
' bomrawmaterials row of the item's bomID. Dimension codes come from stored query texts whose
' placeholders are filled in and embedded as subqueries.
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    Public Sub AddItem(ByVal mItemcode As String)

        Dim mSQL As String = ""

        ' The BasePage instance serves only as the gateway for GetSQLQuery and RunSQL, and every
        ' query goes to the database named by Session("dbName").
        Dim ogmitem As New BasePage
        Dim odt As New DataTable

        ' These defaults stand when the item lookup returns no row: one item per sales unit, price
        ' 0 and empty units, so a missing item still produces a zero-priced line.
        Dim mNumInSales As Double = 1
        Dim mSalesUOM As String = ""
        Dim mInventoryUoM As String = ""
        Dim mPrice As Double = 0
        Dim mvatGroup As String = ""
        Dim mVatStatus As String = ""
        Dim mrate As Double = 0
        Dim mUnitPrice As Double = 0
        ' mCurrency stays PHP throughout and is what gets written to currencyCode, while the
        ' combo's selection goes to lineCurrency.
        Dim mCurrency As String = "PHP"
        Dim mLineTotalLocal As Double = 0
        Dim mLineTotalFc As Double = 0
        Dim mListName As String = ""

        Dim mAddCharge As Double = 0
        Dim mAddDiscount As Double = 0
        Dim mItemName As String = ""
        Dim mItmsGrpCod As String = ""
        Dim mIsSalesBom As String = ""
        Dim mBOMID As String = ""
        ' This is set to Y only when the customer's VAT group is VAT03. It switches the tax math
        ' from adding tax on top of the price to extracting tax already included in it.
        Dim mIsVATMandatory As String = "N"

        Dim dt As New DataTable

        ' Left joins keep the customer row even without a tax group or price list. ifnull turns
        ' those gaps into empty strings and rate 0, and rate 0 disables the tax branches below.
        mSQL = "select  ifnull(c.ECVatGroup,'') as ECVatGroup, " &
               "         ifnull(t.name,'L') as taxName, " &
               "         ifnull(p.listname,'') as listname, " &
               "         ifnull(c.VatStatus,'') as VatStatus, " &
               "         ifnull(t.rate,'0') as rate " &
               "From Customer c " &
               "Left Join TaxGroup T on c.ECVatGroup = T.code " &
               "Left Join pricelist P on c.listnum=P.listnum " &
               "where c.code = '" & EscapeSql(Trim(txtCustomerCode.Text)) & "' "

        dt = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
        ' If the customer code matches no row, the loop does nothing and all four values keep
        ' their defaults. If it matches several rows, the last row's values win.
        For Each row In dt.Rows
            ' Row values are Object and are converted on assignment, so the ifnull defaults in the
            ' query are what keep DBNull out of these String and Double variables.
            mvatGroup = row("ECVatGroup")
            mrate = row("rate")
            mVatStatus = row("VatStatus")
            mListName = row("listname")

            ' UCase makes the comparison case-insensitive, so vat03 also counts.
            If UCase(mvatGroup) = "VAT03" Then
                mIsVATMandatory = "Y"
            End If

        Next

        ' The price comes from prclst for the customer's list name and the session branch. With no
        ' matching price row, the left join still returns the item with price 0.
        mSQL = "SELECT ifnull(p.price,0) as price, " & _
               "       ifnull(i.itmnme,'') as itmnme, " & _
               "       ifnull(i.salesUOM,'') as salesUOM, " & _
               "       ifnull(i.inventoryUoM,'') as inventoryUoM, " & _
               "        ifnull(i.numinsales,1) as numinsales, " & _
               "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " & _
               "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
               "       ifnull(i.bomID,0) as bomID" & _
               " FROM ITEM i LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & EscapeSql(mListName) & "' and p.brcode='" & EscapeSql(Session("brcode")) & "' " & _
               "Where i.itmcode = '" & EscapeSql(mItemcode) & "'"

        odt = ogmitem.GetSQLQuery(mSQL, Session("dbName"))

        ' If several rows come back, the last one wins. mUnitPrice is the price of one sales unit:
        ' list price times items per sales unit, e.g. price 50 with numinsales 12 gives 600.
        For Each orow In odt.Rows
            mPrice = orow("price")
            mItemName = orow("itmnme")
            mSalesUOM = orow("salesUOM")
            mItmsGrpCod = orow("itmsgrpcod")
            mInventoryUoM = orow("inventoryUoM")
            mIsSalesBom = orow("isSalesBom")
            mBOMID = orow("bomID")
            ' ifnull only covers NULL, so a stored numinsales of 0 makes the unit price 0.
            mNumInSales = orow("numinsales")
            mUnitPrice = mPrice * mNumInSales
        Next

        ' Only a non-PHP currency scales the unit price. A non-numeric or zero rate is first
        ' replaced by 1, so 600 with rate 0 ends as 600 rather than 0.
        If cboCurrency.SelectedValue <> "PHP" Then
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = "1"
            End If
            If CDbl(txtExchangeRate.Text) = 0 Then
                txtExchangeRate.Text = "1"
            End If

            mUnitPrice = mUnitPrice * CDbl(txtExchangeRate.Text)
        End If

        ' Service documents drop the units and force one item per unit. mUnitPrice, however, was
        ' already computed with the item's own numinsales above.
        If cboDocType.SelectedValue = "Service" Then

            mSalesUOM = ""
            mInventoryUoM = ""
            mNumInSales = 1
            mAddDiscount = 0

            ' Tax applies only with a positive rate and VAT status L. At rate 12, inclusive (Y)
            ' price 112 gives 112 - 112/1.12 = 12 tax and a line total of 112. Exclusive price 100
            ' gives 100 × 0.12 = 12 tax and a line total of 112.
            If mrate > 0 And mVatStatus = "L" Then
                If UCase(mIsVATMandatory) = "Y" Then
                    mAddCharge = (mPrice * mNumInSales) - mAddDiscount - ((mPrice * mNumInSales) - mAddDiscount) / (1 + (mrate / 100))
                Else
                    mAddCharge = ((mPrice * mNumInSales) - mAddDiscount) * (mrate / 100)
                End If
            Else
                mAddCharge = 0
            End If

            ' With inclusive VAT the tax is already inside the price, so it is not added to the
            ' line total again.
            If UCase(mIsVATMandatory) = "Y" Then
                mLineTotalLocal = (mPrice * mNumInSales) - mAddDiscount
            Else
                mLineTotalLocal = (mPrice * mNumInSales) - mAddDiscount + mAddCharge
            End If

            ' The foreign total is the local total times the exchange rate, e.g. 112 at rate 1
            ' stays 112. The rate is read from the textbox even for PHP documents.
            mLineTotalFc = mLineTotalLocal * CDbl(txtExchangeRate.Text)

            'Start Dimension---------------------------------------------------------------------------------

            Dim ocrcd As String = ""
            ' ocrcd through ocrcd5 hold the dimActive value for Dimension 1 to Dimension 5. They
            ' decide which of the five ocrCode columns get a looked-up value.
            Dim ocrcd2 As String = ""
            Dim ocrcd3 As String = ""
            Dim ocrcd4 As String = ""
            Dim ocrcd5 As String = ""

            ' Each ocr starts as the SQL literal ''. When its dimension is off or no stored query
            ' exists, the IFNULL((...),'') wrapper in the insert still forms a valid expression
            ' that yields an empty string.
            Dim ocr1 As String = "''"
            Dim ocr2 As String = "''"
            Dim ocr3 As String = "''"
            Dim ocr4 As String = "''"
            Dim ocr5 As String = "''"

            Dim dtDim As New DataTable
            mSQL = "Select dimName, " &
                    "      ifnull(dimActive,0) as dimActive, " &
                    "      ifnull(DimDesc,'') as DimDesc " &
                    "From dimension Order by dimcode "
            ' Dimension settings are read on every call, so a change to the dimension table takes
            ' effect on the next item added.
            dtDim = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
            For Each row In dtDim.Rows
                ' Only rows named exactly Dimension 1 to Dimension 5 are used and other names are
                ' ignored. A repeated name lets the later row, in dimcode order, win.
                Select Case row("dimName")
                    Case "Dimension 1"
                        ocrcd = row("dimActive")
                    Case "Dimension 2"
                        ocrcd2 = row("dimActive")
                    Case "Dimension 3"
                        ocrcd3 = row("dimActive")
                    Case "Dimension 4"
                        ocrcd4 = row("dimActive")
                    Case "Dimension 5"
                        ocrcd5 = row("dimActive")
                End Select
            Next

            ' For an active dimension, the queryString of the active qfields row for module 36 and
            ' field ocrCode becomes the subquery. If several rows match, the last one read wins.
            If ocrcd = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr1 = row("queryString")
                Next

                ' Placeholders are plain text substitutions: every occurrence of @customerCode,
                ' @itemCode and @usercd becomes the escaped, trimmed value. The rest of the stored
                ' query is kept exactly as written.
                ocr1 = Replace(ocr1, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr1 = Replace(ocr1, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr1 = Replace(ocr1, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))

            Else
                ocr1 = "''"
            End If
            ' Dimensions 2 to 5 repeat the same lookup with fieldName ocrCode2 to ocrCode5, each
            ' falling back to the '' literal when inactive.
            If ocrcd2 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode2' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr2 = row("queryString")
                Next

                ocr2 = Replace(ocr2, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr2 = Replace(ocr2, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr2 = Replace(ocr2, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))

            Else
                ocr2 = "''"
            End If
            If ocrcd3 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode3' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr3 = row("queryString")
                Next

                ocr3 = Replace(ocr3, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr3 = Replace(ocr3, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr3 = Replace(ocr3, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))
            Else
                ocr3 = "''"
            End If
            If ocrcd4 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode4' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr4 = row("queryString")
                Next

                ocr4 = Replace(ocr4, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr4 = Replace(ocr4, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr4 = Replace(ocr4, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))
            Else
                ocr4 = "''"
            End If
            If ocrcd5 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode5' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr5 = row("queryString")
                Next

                ocr5 = Replace(ocr5, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr5 = Replace(ocr5, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr5 = Replace(ocr5, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))
            Else
                ocr5 = "''"
            End If

            'End Dimension-----------------------------------------------------------------------------------


            mSQL = "Insert Into returnl ( " &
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
                   " inventoryUOM, " &
                   " ItemsPerUnit, " &
                   " taxCode, " &
                   " taxAmount, " &
                   " lineTotalLocal, " &
                   " lineCurrency, " &
                   " lineTotalForeign, " &
                   " dtAdded, " &
                   " ocrCode, " &
                   " ocrCode2, " &
                   " ocrCode3, " &
                   " ocrCode4, " &
                   " ocrCode5 " &
                   " ) Values ( " &
                   " '" & EscapeSql(Session("transNo")) & "', " &
                   " '" & EscapeSql(Session("brcode")) & "', " &
                   " '" & EscapeSql(Session("usercd")) & "', " &
                   " '" & (gvList.Rows.Count + 1) & "', " &
                   " '" & (gvList.Rows.Count + 1) & "', " &
                   " '" & EscapeSql(Trim(mItemName)) & "', " &
                   " '" & mUnitPrice & "', " &
                   " '" & mCurrency & "', " &
                   " '" & CDbl(txtExchangeRate.Text) & "', " &
                   " '" & 1 & "', " &
                   " '', " &
                   " '" & EscapeSql(cboWarehouse.SelectedValue) & "', " &
                   " '" & EscapeSql(Trim(UCase(mSalesUOM))) & "', " &
                   " '" & mAddDiscount & "', " &
                   " '" & EscapeSql(mInventoryUoM) & "', " &
                   " '" & mNumInSales & "', " &
                   " '" & EscapeSql(mvatGroup) & "', " &
                   " '" & mAddCharge & "', " &
                   " '" & mLineTotalLocal & "', " &
                   " '" & EscapeSql(cboCurrency.SelectedValue) & "', " &
                   " '" & mLineTotalFc & "', " &
                   " now(), " &
                   " IFNULL((" & ocr1 & "),''), " &
                   " IFNULL((" & ocr2 & "),''), " &
                   " IFNULL((" & ocr3 & "),''), " &
                   " IFNULL((" & ocr4 & "),''), " &
                   " IFNULL((" & ocr5 & "),'') " &
                   " ) "

            ' This inserts a single line whose serno and itemcd both get gvList.Rows.Count + 1, so
            ' a grid with 3 rows yields 4 and the item code itself is not stored. qty is 1,
            ' lnstatus is empty, and the warehouse comes from cboWarehouse.
            Call ogmitem.RunSQL(mSQL, Session("dbName"))

        Else

            Dim dtSalesBomRawMaterial As New DataTable

            ' Every document type other than Service lands here. Units and mNumInSales keep the
            ' item's values, so with price 50 and numinsales 12 the pre-tax amount is 600.
            mAddDiscount = 0

            ' This is the same tax rule as the Service branch, applied to the full sales-unit
            ' amount. For example, exclusive 600 at rate 12 gives 72 tax and a 672 line total.
            If mrate > 0 And mVatStatus = "L" Then
                If UCase(mIsVATMandatory) = "Y" Then
                    mAddCharge = (mPrice * mNumInSales) - mAddDiscount - ((mPrice * mNumInSales) - mAddDiscount) / (1 + (mrate / 100))
                Else
                    mAddCharge = ((mPrice * mNumInSales) - mAddDiscount) * (mrate / 100)
                End If
            Else
                mAddCharge = 0
            End If

            If UCase(mIsVATMandatory) = "Y" Then
                mLineTotalLocal = (mPrice * mNumInSales) - mAddDiscount
            Else
                mLineTotalLocal = (mPrice * mNumInSales) - mAddDiscount + mAddCharge
            End If

            ' As in the Service branch, the foreign total is the local total times the textbox
            ' rate.
            mLineTotalFc = mLineTotalLocal * CDbl(txtExchangeRate.Text)


            'Start Dimension---------------------------------------------------------------------------------

            Dim ocrcd As String = ""
            Dim ocrcd2 As String = ""
            Dim ocrcd3 As String = ""
            Dim ocrcd4 As String = ""
            Dim ocrcd5 As String = ""

            Dim ocr1 As String = "''"
            Dim ocr2 As String = "''"
            Dim ocr3 As String = "''"
            Dim ocr4 As String = "''"
            Dim ocr5 As String = "''"

            Dim dtDim As New DataTable
            ' This dimension lookup repeats the Service branch's block, so any change to how
            ' ocrCode values are resolved has to be made in both places.
            mSQL = "Select dimName, " &
                    "      ifnull(dimActive,0) as dimActive, " &
                    "      ifnull(DimDesc,'') as DimDesc " &
                    "From dimension Order by dimcode "
            dtDim = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
            For Each row In dtDim.Rows
                Select Case row("dimName")
                    Case "Dimension 1"
                        ocrcd = row("dimActive")
                    Case "Dimension 2"
                        ocrcd2 = row("dimActive")
                    Case "Dimension 3"
                        ocrcd3 = row("dimActive")
                    Case "Dimension 4"
                        ocrcd4 = row("dimActive")
                    Case "Dimension 5"
                        ocrcd5 = row("dimActive")
                End Select
            Next
            ' Each resolved subquery is spliced into both SELECTs of the union below, so the FG
            ' line and every RM line get the same dimension codes. When no bomrawmaterials row
            ' matches mBOMID, only the FG line is inserted.
            If ocrcd = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr1 = row("queryString")
                Next

                ocr1 = Replace(ocr1, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr1 = Replace(ocr1, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr1 = Replace(ocr1, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))

            Else
                ocr1 = "''"
            End If
            If ocrcd2 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode2' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr2 = row("queryString")
                Next

                ocr2 = Replace(ocr2, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr2 = Replace(ocr2, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr2 = Replace(ocr2, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))

            Else
                ocr2 = "''"
            End If
            If ocrcd3 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode3' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr3 = row("queryString")
                Next

                ocr3 = Replace(ocr3, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr3 = Replace(ocr3, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr3 = Replace(ocr3, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))
            Else
                ocr3 = "''"
            End If
            If ocrcd4 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode4' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr4 = row("queryString")
                Next

                ocr4 = Replace(ocr4, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr4 = Replace(ocr4, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr4 = Replace(ocr4, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))
            Else
                ocr4 = "''"
            End If
            If ocrcd5 = 1 Then

                Dim dtocr As New DataTable

                mSQL = "SELECT queryString From qfields " & _
                       "Where isActive=1 and moduleID = '" & 36 & "' " & _
                       "   and fieldName = 'ocrCode5' "

                dtocr = ogmitem.GetSQLQuery(mSQL, Session("dbName"))
                For Each row In dtocr.Rows
                    ocr5 = row("queryString")
                Next

                ocr5 = Replace(ocr5, "@customerCode", EscapeSql(Trim(txtCustomerCode.Text)))
                ocr5 = Replace(ocr5, "@itemCode", EscapeSql(Trim(mItemcode)))
                ocr5 = Replace(ocr5, "@usercd", EscapeSql(Trim(Convert.ToString(Session("usercd")))))
            Else
                ocr5 = "''"
            End If

            'End Dimension-----------------------------------------------------------------------------------


            mSQL = "Insert Into returnl ( " & _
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
                    " )    " & _
                    "  (   " & _
                    "   SELECT  " & _
                    "       '" & EscapeSql(Session("transNo")) & "', " & _
                    "       '" & EscapeSql(Session("brcode")) & "', " & _
                    "       '" & EscapeSql(Session("usercd")) & "', " & _
                    "       '" & EscapeSql(Trim(mItemcode)) & "', " & _
                    "       '" & EscapeSql(Trim(mItemcode)) & "', " & _
                    "       '" & EscapeSql(Trim(mItemName)) & "', " & _
                    "       '" & mUnitPrice & "', " & _
                    "       '" & mCurrency & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & 1 & "', " & _
                    "       '', " & _
                    "       '" & EscapeSql(cboWarehouse.SelectedValue) & "', " & _
                    "       '" & EscapeSql(Trim(UCase(mSalesUOM))) & "', " & _
                    "       now(), " & _
                    "       '" & EscapeSql(mBOMID) & "', " & _
                    "       'FG', " & _
                    "       '" & mAddDiscount & "', " & _
                    "       '" & EscapeSql(mInventoryUoM) & "', " & _
                    "       '" & mNumInSales & "', " & _
                    "       '" & EscapeSql(mvatGroup) & "', " & _
                    "       '" & mAddCharge & "', " & _
                    "       '" & mLineTotalLocal & "', " & _
                    "       '" & EscapeSql(cboCurrency.SelectedValue) & "', " & _
                    "       '" & mLineTotalFc & "', " & _
                    "       IFNULL((" & ocr1 & "),''), " & _
                    "       IFNULL((" & ocr2 & "),''), " & _
                    "       IFNULL((" & ocr3 & "),''), " & _
                    "       IFNULL((" & ocr4 & "),''), " & _
                    "       IFNULL((" & ocr5 & "),'') " & _
                    "   ) " & _
                    "   UNION ALL " & _
                    "   ( " & _
                    "     SELECT  " & _
                    "       '" & EscapeSql(Session("transNo")) & "', " & _
                    "       '" & EscapeSql(Session("brcode")) & "', " & _
                    "       '" & EscapeSql(Session("usercd")) & "', " & _
                    "       i.itmcode, " & _
                    "       i.itmcode, " & _
                    "       i.itmnme, " & _
                    "       i.unitprice, " & _
                    "       '" & mCurrency & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       (" & 1 & " * b.qty) , " & _
                    "       '', " & _
                    "       '" & EscapeSql(cboWarehouse.SelectedValue) & "', " & _
                    "       b.UoM, " & _
                    "       now(), " & _
                    "       '" & EscapeSql(mBOMID) & "', " & _
                    "       'RM', " & _
                    "       '" & 0 & "', " & _
                    "       i.inventoryUOM, " & _
                    "       '" & 1 & "', " & _
                    "       '" & EscapeSql(mvatGroup) & "', " & _
                    "       0, " & _
                    "       0 , " & _
                    "       '" & EscapeSql(cboCurrency.SelectedValue) & "', " & _
                    "       0, " & _
                    "       IFNULL((" & ocr1 & "),''), " & _
                    "       IFNULL((" & ocr2 & "),''), " & _
                    "       IFNULL((" & ocr3 & "),''), " & _
                    "       IFNULL((" & ocr4 & "),''), " & _
                    "       IFNULL((" & ocr5 & "),'') " & _
                    "     FROM bomrawmaterials b  " & _
                    "     LEFT JOIN Item i on i.itmcode=b.itemcode  " & _
                    "     Where b.bomID = '" & EscapeSql(mBOMID) & "'   " & _
                    "   ) " & _
                    "  "

            ' The first SELECT is the FG line, with the item code as serno. The second adds one RM
            ' line per component, with quantity 1 × b.qty, the component's own unitprice, and zero
            ' tax, discount and totals. UNION ALL keeps two identical component rows as two
            ' lines. For a component missing from Item, the i columns come back NULL.
            Call ogmitem.RunSQL(mSQL, Session("dbName"))
        End If

    End Sub

    ''' <summary>
    ''' Converts any value, including Nothing or DBNull from Session, into a string with
    ''' Convert.ToString. MySqlHelper.EscapeString then escapes characters such as quotes and
    ''' backslashes so the value can sit inside the single-quoted literals the queries build. It
    ''' adds no surrounding quotes itself.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
