Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Adds one draft line for the entered item or service to invoicel, tagged with the session
    ''' branch and user and an empty transaction number. It first reads the customer's tax group,
    ''' rate, VAT status, price list and withholding code. For item documents it then reads the
    ''' item's price on that list for the session branch, plus its units and BOM ID; service
    ''' documents skip that lookup and start at zero. VAT, withholding tax and line totals are
    ''' derived from those values and the row is inserted. For items, a single INSERT…SELECT also
    ''' adds one component row per raw-material entry of the item's BOM.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)

        Dim tmpSQL As String = ""
        ' d supplies GetSQLQuery and RunSQL; every call passes the database name held in
        ' Session("dbName").
        Dim d As New BasePage
        Dim tmptable As New DataTable
        ' Items per sales unit. It stays 1 unless the item lookup returns a value, and that query
        ' also turns a null column into 1, so the gross below is never multiplied by 0 through a
        ' missing value.
        Dim mNumInSales As Double = 1
        Dim mSalesUom As String = ""
        Dim mInventoryUoM As String = ""
        Dim mDiscountper As Double = 0
        Dim mTaxCode As String = ""
        Dim mTaxType As String = ""
        Dim mTaxRate As Double = 0
        Dim mWTax As Double = 0
        ' Written to the currencyCode column of every row this method inserts, and nothing here
        ' changes it; the currency the user selected goes to lineCurrency instead.
        Dim mCurrencyCode As String = "PHP"
        Dim mLineTotalLocal As Double = 0
        Dim mLineTotalForeign As Double = 0
        Dim mListname As String = ""
        Dim mGrossAmount As Double = 0
        Dim mUnitPrice As Double = 0
        Dim mItemDesc As String = ""
        Dim mItemGroup As String = ""
        Dim mIsSalesBom As String = ""
        Dim mBomID As String = ""
        Dim mWtaxcode As String = ""
        Dim mWtaxamount As Double = 0
        ' 'Y' marks prices as VAT-inclusive. That choice changes both the VAT formula and the
        ' withholding base below, and it only becomes 'Y' when the customer's tax group code is
        ' VAT03.
        Dim mVatInc As String = "N"
        Dim ntable As New Data.DataTable

        ' The left joins keep the customer row even without a tax group or price list. The ifnull
        ' defaults then give an empty code, rate 0 and an empty list name, which later means no
        ' VAT and no list-price match. The customer code is trimmed and escaped before it goes
        ' into the SQL.
        tmpSQL = "select " & _
            " ifnull(c.ECVatGroup,'') as ECVatGroup, " & _
            "         ifnull(t.name,'L') as taxName, " & _
            "         ifnull(p.listname,'') as listname, " & _
            "         ifnull(c.VatStatus,'') as VatStatus, " & _
            "         ifnull(c.WtCode,'') as WtCode, " & _
            "         ifnull(t.rate,'0') as rate " & _
            "From Customer c " & _
            "Left Join TaxGroup T on c.ECVatGroup = T.code " & _
            "Left Join pricelist P on c.listnum=P.listnum " & _
            "where c.code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' "

        ' If the customer is not found, the loop body never runs and every tax value keeps its
        ' default (no VAT, no withholding code). If several rows came back, the last one would
        ' win.
        ntable = d.GetSQLQuery(tmpSQL, Session("dbName"))
        For Each row In ntable.Rows
            mTaxCode = row("ECVatGroup")
            mTaxRate = row("rate")
            mTaxType = row("VatStatus")
            mListname = row("listname")
            mWtaxcode = row("wtcode")

            ' UCase makes the match case-insensitive, so a code stored as 'vat03' also sets the
            ' inclusive flag.
            If UCase(mTaxCode) = "VAT03" Then
                mVatInc = "Y"
            End If
        Next

        ' Service lines get no item lookup: price, description and units are blank or zero. Every
        ' amount computed below therefore comes out as 0, and the line is inserted as a
        ' zero-valued row whose figures are set later through the grid.
        If cboDocType.SelectedValue = "Service" Then
            mUnitPrice = 0
            mItemDesc = ""
            mSalesUom = ""
            mItemGroup = ""
            mInventoryUoM = ""
            mIsSalesBom = "FG"
            mBomID = CStr(0)
            mNumInSales = 1
            mGrossAmount = 0
        Else

            'Get Sales UoM & Inventory UoM
            tmpSQL = "SELECT " & _
                     "ifnull(p.price,0) as price, " & _
                     "       ifnull(i.itmnme,'') as itmnme, " & _
                     "       ifnull(i.salesUOM,'') as salesUOM, " & _
                     "       ifnull(i.inventoryUoM,'') as inventoryUoM, " & _
                     "        ifnull(i.numinsales,1) as numinsales, " & _
                     "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " & _
                     "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
                     "       ifnull(i.bomID,0) as bomID " & _
                     "FROM ITEM i " & _
                     "LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & mListname & "' and p.brcode='" & Session("brcode") & "' " & _
                     "Where i.itmcode = '" & MySqlHelper.EscapeString(mItemcode) & "'"

            ' The price comes from prclst for the customer's list name and the session branch.
            ' With no matching price row the LEFT JOIN leaves price null, ifnull turns it into 0,
            ' and the item is still inserted.
            tmptable = d.GetSQLQuery(tmpSQL, Session("dbName"))
            For Each row In tmptable.Rows
                mUnitPrice = row("price")
                mItemDesc = row("itmnme")
                mSalesUom = row("salesUOM")
                mItemGroup = row("itmsgrpcod")
                mInventoryUoM = row("inventoryUoM")
                mIsSalesBom = row("isSalesBom")
                mBomID = row("bomID")
                mNumInSales = row("numinsales")
                ' Gross is the price per sales unit: a list price of 50 with 12 items per sales
                ' unit gives 600. This value, not the plain unit price, is what the insert stores
                ' in unitprice.
                mGrossAmount = mUnitPrice * mNumInSales
            Next
        End If

        ' A non-numeric rate is reset to 1 before any CDbl call on it, so the later conversions of
        ' this box cannot fail on text.
        If Not IsNumeric(txtExchangeRate.Text) Then
            txtExchangeRate.Text = "1"
        End If

        ' Only a non-PHP currency scales the gross: 600 at rate 2 becomes 1200. A zero rate is
        ' first turned into 1, so the product never collapses to 0. The VAT and total formulas
        ' below use the unscaled price times items per unit, not this gross.
        If cboCurrency.SelectedValue <> "PHP" Then

            If CDbl(txtExchangeRate.Text) = 0 Then
                txtExchangeRate.Text = "1"
            End If

            mGrossAmount = mGrossAmount * CDbl(txtExchangeRate.Text)
        End If

        If cboDocType.SelectedValue = "Service" Then
            mSalesUom = ""
            mInventoryUoM = ""
            mNumInSales = 1
            ' The discount is fixed at 0 when a line is added; discount percentages are entered
            ' later through the grid.
            mDiscountper = 0

            ' VAT is computed only for a positive rate with VAT status 'L'. Worked example with
            ' base 600 and rate 12: inclusive gives 600 − 600/1.12 ≈ 64.29, carving the VAT out of
            ' the price. Exclusive gives 600 × 0.12 = 72, adding the VAT on top.
            If mTaxRate > 0 And mTaxType = "L" Then
                If UCase(mVatInc) = "Y" Then
                    mWTax = (mUnitPrice * mNumInSales) - mDiscountper - (((mUnitPrice * mNumInSales) - mDiscountper) / (1 + (mTaxRate / 100)))
                Else
                    mWTax = ((mUnitPrice * mNumInSales) - mDiscountper) * (mTaxRate / 100)
                End If
            Else
                mWTax = 0
            End If

            Dim dtRate As New DataTable
            ' Fetches the latest withholding rate whose effective date has already passed. With an
            ' empty or unknown code, no row comes back and the withholding amount stays 0.
            tmpSQL = "Select Rate, " & _
                     "       category, " & _
                     "       BaseType FRom withholdingtax Where wtcode = '" & mWtaxcode & "'  " & _
                     "   and effecDate < now() Order by effecdate desc Limit 1"

            dtRate = d.GetSQLQuery(tmpSQL, Session("dbName"))
            For Each row In dtRate.Rows
                ' BaseType 'N' applies the rate to the amount without VAT, and any other value
                ' applies it to the amount with VAT. For an exclusive base of 600 with 72 VAT at
                ' 2%: 'N' gives 12, otherwise (600 + 72) × 0.02 = 13.44. For inclusive prices, 'N'
                ' subtracts the carved-out VAT first.
                If Trim(row("BaseType")) = "N" Then
                    If UCase(mVatInc) = "Y" Then
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper - mWTax) * (CDbl(row("rate")) / 100)
                    Else
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper) * (CDbl(row("rate")) / 100)
                    End If
                Else
                    If UCase(mVatInc) = "Y" Then
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper) * (CDbl(row("rate")) / 100)
                    Else
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper + mWTax) * (CDbl(row("rate")) / 100)
                    End If
                End If

                If Trim(row("category")) = "I" Then
                    mWtaxamount = mWtaxamount
                Else
                    mWtaxamount = mWtaxamount
                End If
            Next

            ' An inclusive price already holds the VAT, so the line total is just the price net of
            ' discount. Exclusive adds the VAT: 600 becomes 672 at 12%.
            If UCase(mVatInc) = "Y" Then
                mLineTotalLocal = (mUnitPrice * mNumInSales) - mDiscountper
            Else
                mLineTotalLocal = (mUnitPrice * mNumInSales) - mDiscountper + mWTax
            End If

            ' The foreign total multiplies the local total by the header rate. The earlier checks
            ' ensure that rate is numeric and, for non-PHP currencies, not zero.
            mLineTotalForeign = mLineTotalLocal * CDbl(txtExchangeRate.Text)

            ' The service insert writes one row with quantity 1 and an empty line status. Wtax is
            ' 'Y' whenever the customer has a withholding code. The three ocr columns get the
            ' customer's cost center, an empty string, and the sales employee code linked through
            ' the customer's slpcode, each falling back to '' when its subquery finds nothing.
            tmpSQL = "Insert Into invoicel ( " & _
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
                    " inventoryUOM, " & _
                    " ItemsPerUnit, " & _
                    " taxCode, " & _
                    " taxAmount, " & _
                    " lineTotalLocal, " & _
                    " lineCurrency, " & _
                    " lineTotalForeign, " & _
                    " Wtax, " & _
                    " WtaxAmount, " & _
                    " vatinc, " & _
                    " dtAdded, " & _
                    " ocrCode, " & _
                    " ocrCode2, " & _
                    " ocrCode3  " & _
                    " ) Values (  " & _
                    " '', " & _
                    " '" & Session("brcode") & "', " & _
                    " '" & Session("usercd") & "', " & _
                    " '" & MySqlHelper.EscapeString(Trim(mItemcode)) & "', " & _
                    " '" & MySqlHelper.EscapeString(Trim(mItemcode)) & "', " & _
                    " '" & Replace(Trim(mItemDesc), "'", "''") & "', " & _
                    " '" & mGrossAmount & "', " & _
                    " '" & mCurrencyCode & "', " & _
                    " '" & CDbl(txtExchangeRate.Text) & "', " & _
                    " '1', " & _
                    " '', " & _
                    " '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                    " '" & MySqlHelper.EscapeString(Trim(UCase(mSalesUom))) & "', " & _
                    " '" & mDiscountper & "', " & _
                    " '" & MySqlHelper.EscapeString(mInventoryUoM) & "', " & _
                    " '" & mNumInSales & "', " & _
                    " '" & MySqlHelper.EscapeString(mTaxCode) & "', " & _
                    " '" & mWTax & "', " & _
                    " '" & mLineTotalLocal & "', " & _
                    " '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                    " '" & mLineTotalForeign & "', " & _
                    " '" & IIf(mWtaxcode = "", "N", "Y") & "', " & _
                    " '" & mWtaxamount & "', " & _
                    " '" & mVatInc & "', " & _
                    " now(), " & _
                    " IFNULL((select u_cost_center from customer where code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'),''), " & _
                    " '', " & _
                    " IFNULL((select s.U_SalesEmpCode from salesemp s join customer c on c.slpcode=s.sempcd where c.code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'),'') " & _
                    " ) "

            d.RunSQL(tmpSQL, Session("dbName"))
        Else
            Dim layaItmTable As New DataTable
            mDiscountper = 0

            ' Same VAT, withholding and total rules as the service branch. Here the price and
            ' items per unit come from the item lookup, so the figures are normally non-zero, e.g.
            ' 600 with 72 VAT and a 672 total.
            If mTaxRate > 0 And mTaxType = "L" Then
                If UCase(mVatInc) = "Y" Then
                    mWTax = (mUnitPrice * mNumInSales) - mDiscountper - (((mUnitPrice * mNumInSales) - mDiscountper) / (1 + (mTaxRate / 100)))
                Else
                    mWTax = ((mUnitPrice * mNumInSales) - mDiscountper) * (mTaxRate / 100)
                End If
            Else
                mWTax = 0
            End If

            Dim dtRate As New DataTable
            tmpSQL = "Select Rate, " & _
                      "       category, " & _
                      "       BaseType FRom withholdingtax Where wtcode = '" & mWtaxcode & "'  " & _
                      "   and effecDate < now() Order by effecdate desc Limit 1"

            dtRate = d.GetSQLQuery(tmpSQL, Session("dbName"))
            For Each row In dtRate.Rows
                If Trim(row("BaseType")) = "N" Then
                    If UCase(mVatInc) = "Y" Then
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper - mWTax) * (CDbl(row("rate")) / 100)
                    Else
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper) * (CDbl(row("rate")) / 100)
                    End If
                Else
                    If UCase(mVatInc) = "Y" Then
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper) * (CDbl(row("rate")) / 100)
                    Else
                        mWtaxamount = ((mUnitPrice * mNumInSales) - mDiscountper + mWTax) * (CDbl(row("rate")) / 100)
                    End If
                End If

                If Trim(row("category")) = "I" Then
                    mWtaxamount = mWtaxamount
                Else
                    mWtaxamount = mWtaxamount
                End If
            Next

            If UCase(mVatInc) = "Y" Then
                mLineTotalLocal = (mUnitPrice * mNumInSales) - mDiscountper
            Else
                mLineTotalLocal = (mUnitPrice * mNumInSales) - mDiscountper + mWTax
            End If

            mLineTotalForeign = mLineTotalLocal * CDbl(txtExchangeRate.Text)

            ' One statement inserts the header and its components. The first SELECT is the item
            ' row tagged bomClass 'FG', with the computed totals and the item's brand in ocrCode2.
            ' The UNION ALL part adds one 'RM' row per bomrawmaterials entry with the same bomID.
            ' Component rows carry zero tax and totals, withholding 'N', and quantity 1 × the BOM
            ' quantity; the apply-changes handler rescales that when the header quantity changes.
            ' When no component matches the bomID, only the header row is inserted.
            tmpSQL = "Insert Into invoicel ( " & _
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
                       " Wtax, " & _
                       " WtaxAmount, " & _
                       " vatinc, " & _
                       " ocrCode, " & _
                       " ocrCode2, " & _
                       " ocrCode3  " & _
                       " )      " & _
                       " (      " & _
                       "   SELECT         " & _
                       "       '', " & _
                       "       '" & Session("brcode") & "', " & _
                       "       '" & Session("usercd") & "', " & _
                       "       '" & MySqlHelper.EscapeString(Trim(mItemcode)) & "', " & _
                       "       '" & MySqlHelper.EscapeString(Trim(mItemcode)) & "', " & _
                       "       '" & Replace(Trim(mItemDesc), "'", "''") & "', " & _
                       "       '" & mGrossAmount & "', " & _
                       "       '" & mCurrencyCode & "', " & _
                       "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                       "       '1', " & _
                       "       '', " & _
                       "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                       "       '" & MySqlHelper.EscapeString(Trim(UCase(mSalesUom))) & "', " & _
                       "       now(), " & _
                       "       '" & mBomID & "', " & _
                       "       '" & "FG" & "', " & _
                       "       '" & mDiscountper & "', " & _
                       "       '" & MySqlHelper.EscapeString(mInventoryUoM) & "', " & _
                       "       '" & mNumInSales & "', " & _
                       "       '" & MySqlHelper.EscapeString(mTaxCode) & "', " & _
                       "       '" & mWTax & "', " & _
                       "       '" & mLineTotalLocal & "', " & _
                       "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                       "       '" & mLineTotalForeign & "', " & _
                       "       '" & IIf(mWtaxcode = "", "N", "Y") & "', " & _
                       "       '" & mWtaxamount & "', " & _
                       "       '" & mVatInc & "', " & _
                       "       IFNULL((select u_cost_center from customer where code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'),''), " & _
                       "       IFNULL((select u_brand from item where itmcode = '" & MySqlHelper.EscapeString(Trim(mItemcode)) & "'),''), " & _
                       "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer c on c.slpcode=s.sempcd where c.code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'),'') " & _
                       "   ) " & _
                       "   UNION ALL " & _
                       "   ( " & _
                       "     SELECT  " & _
                       "       '', " & _
                       "       '" & Session("brcode") & "', " & _
                       "       '" & Session("usercd") & "', " & _
                       "       i.itmcode, " & _
                       "       i.itmcode, " & _
                       "       i.itmnme, " & _
                       "       i.unitprice, " & _
                       "       '" & mCurrencyCode & "', " & _
                       "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                       "       (" & 1 & " * b.qty) , " & _
                       "       '', " & _
                       "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                       "       b.UoM, " & _
                       "       now(), " & _
                       "       '" & mBomID & "', " & _
                       "       'RM', " & _
                       "       '" & "0" & "', " & _
                       "       i.inventoryUOM, " & _
                       "       '" & "1" & "', " & _
                       "       '" & MySqlHelper.EscapeString(mTaxCode) & "', " & _
                       "       0, " & _
                       "       0 , " & _
                       "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                       "       0, " & _
                       "       'N', " & _
                       "       '0', " & _
                       "       'N', " & _
                       "       IFNULL((select u_cost_center from customer where code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'),''), " & _
                       "       IFNULL(i.u_brand,'0'), " & _
                       "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer c on c.slpcode=s.sempcd where c.code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'),'') " & _
                       "     FROM bomrawmaterials b  " & _
                       "     LEFT JOIN Item i on i.itmcode=b.itemcode  " & _
                       "     Where b.bomID = '" & mBomID & "'   " & _
                       "   ) " & _
                       "  "

            ' Header and components go through one RunSQL call, so they are written by a single
            ' statement rather than in separate steps.
            d.RunSQL(tmpSQL, Session("dbName"))
        End If

    End Sub

End Class
