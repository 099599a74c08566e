Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Adds one line to the invoicel table for the current branch and user, or a group of lines for
    ''' a bill-of-materials item. It first reads the customer's VAT group, rate, VAT status, price
    ''' list and withholding code. It then either uses zeroed service defaults or reads the item's
    ''' price and units, and computes VAT, withholding tax and line totals. After resolving up to
    ''' five dimension expressions it runs one INSERT. The Service and non-Service paths repeat the
    ''' same calculations but write different column sets.
    ''' </summary>
    Sub AddItem(ByVal mItemcode As String)
        Dim strSQL As String = ""
        Dim objGlobal As New BasePage
        Dim mydt As New DataTable
        Dim mDocnme As String = ""

        Dim mUoM As String = ""
        ' Starts at 1, so the Service path and an item with no matching row multiply by one.
        ' Otherwise it is replaced by the item's numinsales value.
        Dim mQty As Double = 1
        Dim mInvUoM As String = ""
        Dim mDiscAmount As Double = 0
        Dim mDiscount As Double = 0
        Dim mVatGroup As String = ""
        Dim mVatCategory As String = ""
        Dim mVatrate As Double = 0
        Dim mVatAmount As Double = 0
        ' Stays "PHP" throughout and is written to currencyCode. The user's chosen currency goes
        ' separately into lineCurrency.
        Dim mCurrency As String = "PHP"
        Dim mLineCurrencyTtl As Double = 0
        Dim mLineForeignTotal As Double = 0
        Dim mpricelist As String = ""
        Dim mLinetotal As Double = 0
        Dim mPrice As Double = 0
        Dim mGroupCode As String = ""
        Dim mIsBom As String = ""
        Dim mBomID As String = ""
        ' Customer's withholding code. When it is empty, the Wtax column is written as 'N'.
        Dim mWtaxCode As String = ""
        Dim mEWtax As Double = 0

        ' Starting VAT-inclusive flag taken from the form; the customer lookup below can force it
        ' to "Y". The vatinc column is written from cboDefVatInc directly, so that override
        ' changes the computed amounts but not the stored flag.
        Dim mVatInc As String = cboDefVatInc.SelectedValue
        Dim dtT As New DataTable
        Dim mWarrantyTemplate As String = ""

        ' Both joins are LEFT joins, so a customer with no tax group or price list still returns a
        ' row. That row has taxName 'L', rate '0' and empty strings instead of nulls. The customer
        ' code is trimmed and quote-escaped before it is placed in the literal.
        strSQL = "select  ifnull(c.ECVatGroup,'') as ECVatGroup," &
                          "          ifnull(t.name,'L') as taxName," &
                          "          ifnull(p.listname,'') as listname," &
                          "          ifnull(c.VatStatus,'') as VatStatus," &
                          "          ifnull(c.WtCode,'') as WtCode," &
                          "          ifnull(t.rate,'0') as rate " &
        "From Customer c Left Join TaxGroup T on c.ECVatGroup = T.code " &
        "Left Join pricelist P on c.listnum=P.listnum " &
        "where c.code = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' "

        ' With no matching customer the loop below never runs and the defaults hold. The VAT group
        ' stays empty and the rate stays 0, so there is no VAT. The price list stays empty, so the
        ' price join finds nothing, and there is no withholding code.
        dtT = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
        ' The code column is matched by equality, so normally one row comes back; if several did,
        ' the last one's values would win.
        For Each irow In dtT.Rows
            mVatGroup = irow("ECVatGroup")
            mVatrate = irow("rate")
            mVatCategory = irow("VatStatus")
            mpricelist = irow("listname")
            mWtaxCode = irow("wtcode")

            ' A VAT03 group always switches the line to VAT-inclusive, whatever the combo box
            ' says; the comparison is case-insensitive.
            If UCase(mVatGroup) = "VAT03" Then
                mVatInc = "Y"
            End If
        Next

        ' Service lines skip the item lookup and every amount starts at zero, so the VAT,
        ' withholding and totals computed later for them come out as zero.
        If cboDocType.SelectedValue = "Service" Then

            mPrice = 0
            mDocnme = ""
            mUoM = ""
            mGroupCode = ""
            mInvUoM = ""
            mIsBom = "FG"
            ' mBomID is a String, so this stores "0".
            mBomID = 0
            mQty = 1
            mLinetotal = 0
        Else

            ' The price comes from the prclst row for the customer's price list and the session
            ' branch. The LEFT JOIN keeps the item when no price exists, and ifnull turns the
            ' missing price into 0. Only active items are returned, so an inactive or unknown code
            ' leaves all defaults in place (price 0, qty 1, empty names).
            strSQL = "SELECT ifnull(p.price,0) as price, " &
                        "       ifnull(i.itmnme,'') as itmnme, " &
                        "       ifnull(i.salesUOM,'') as salesUOM, " &
                        "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " &
                        "       ifnull(i.numinsales,1) as numinsales, " &
                        "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " &
                        "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                        "       ifnull(i.bomID,0) as bomID, " &
                        "       ifnull(i.WarrntTmpl,'') as WarrntTmpl " &
                        "FROM ITEM i LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mpricelist) & "' and p.brcode='" & Session("brcode") & "' " &
                        "Where i.itmcode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mItemcode) & "' and i.isactive=1 "
            mydt = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
            For Each mrow In mydt.Rows
                mPrice = mrow("price")
                mDocnme = mrow("itmnme")
                mUoM = mrow("salesUOM")
                mGroupCode = mrow("itmsgrpcod")
                mInvUoM = mrow("inventoryUoM")
                mIsBom = mrow("isSalesBom")
                ' mBomID later selects the raw materials inserted beneath this item, and the
                ' insert uses it whether or not isSalesBom is set. With the default 0, or a BOM
                ' that has no materials, only the item's own row is inserted.
                mBomID = mrow("bomID")
                ' numinsales replaces the default quantity and becomes 1 when null; it is later
                ' written as ItemsPerUnit.
                mQty = mrow("numinsales")
                mWarrantyTemplate = mrow("WarrntTmpl")
                ' The line total is the price scaled by units per sale, e.g. price 100 and
                ' numinsales 12 give 1200.
                mLinetotal = mPrice * mQty
            Next
        End If

        ' Only non-PHP currencies convert the line total. The non-numeric check must run before
        ' the zero check, because comparing non-numeric text with 0 forces a numeric conversion
        ' that would fail.
        If cboCurrency.SelectedValue <> "PHP" Then
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = "1"
            End If
            If txtExchangeRate.Text = 0 Then
                txtExchangeRate.Text = "1"
            End If
            ' Multiplies by the text value through implicit conversion, e.g. 1200 at a rate of 56
            ' becomes 67200. mLinetotal is later written as the unit price.
            mLinetotal = mLinetotal * txtExchangeRate.Text
        End If

        ' The doc type is tested again because the two paths build different INSERT statements;
        ' the Service one has no BOM columns and adds no raw-material rows.
        If cboDocType.SelectedValue = "Service" Then

            mUoM = ""
            mInvUoM = ""
            mQty = 1
            mDiscAmount = 0

            ' VAT applies only when the customer has a positive rate and VAT status "L". Inclusive
            ' amounts extract the VAT from the gross: 1120 at 12 percent gives 1120 - 1120/1.12 =
            ' 120. Exclusive amounts add it on top: 1000 at 12 percent gives 120. Both operands of
            ' And are evaluated.
            If mVatrate > 0 And mVatCategory = "L" Then
                If UCase(mVatInc) = "Y" Then
                    mVatAmount = mPrice * mQty - mDiscAmount - (mPrice * mQty - mDiscAmount) / (1 + mVatrate / 100)
                Else
                    mVatAmount = (mPrice * mQty - mDiscAmount) * (mVatrate / 100)
                End If
            Else
                mVatAmount = 0
            End If

            ' This check is needed here as well because the earlier rate check only runs for
            ' non-PHP currencies. It replaces non-numeric text but does not catch zero.
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = 1
            End If

            'Withholding Tax
            Dim Wt_dt As New DataTable

            ' Picks the single most recent withholding rate whose effective date has already
            ' passed. When no row matches, including when the customer has no withholding code,
            ' the loop is skipped and mEWtax stays 0.
            strSQL = "Select Rate, " &
                                      "       category, " &
                                      "       BaseType " &
                                  "FRom withholdingtax Where wtcode = '" & mWtaxCode & "' " &
                                  "   and effecDate < now() Order by effecdate desc Limit 1"

            Wt_dt = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
            For Each row In Wt_dt.Rows
                ' BaseType "N" taxes the amount without VAT: inclusive 1120 with 120 VAT at 2
                ' percent gives (1120 - 120) * 0.02 = 20, and exclusive 1000 also gives 20. The
                ' gross branch includes VAT either way: inclusive 1120 * 0.02 = 22.40, and
                ' exclusive (1000 + 120) * 0.02 = 22.40.
                If Trim(row("BaseType")) = "N" Then
                    If UCase(mVatInc) = "Y" Then
                        mEWtax = ((mPrice * mQty) - mDiscAmount - mVatAmount) * (row("rate") / 100)
                    Else
                        mEWtax = ((mPrice * mQty) - mDiscAmount) * (row("rate") / 100)
                    End If
                Else 'based on gross
                    If UCase(mVatInc) = "Y" Then
                        mEWtax = ((mPrice * mQty) - mDiscAmount) * (row("rate") / 100)
                    Else
                        mEWtax = ((mPrice * mQty) - mDiscAmount + mVatAmount) * (row("rate") / 100)
                    End If
                End If
                If Trim(row("category")) = "I" Then
                    mEWtax = mEWtax
                Else
                    mEWtax = mEWtax
                End If

            Next

            ' This is the total in the line currency. An inclusive price already contains VAT, so
            ' 1120 stays 1120; an exclusive price gets VAT added, so 1000 becomes 1120.
            If UCase(mVatInc) = "Y" Then
                mLineCurrencyTtl = mPrice * mQty - mDiscAmount
            Else
                mLineCurrencyTtl = mPrice * mQty - mDiscAmount + mVatAmount
            End If

            ' Converts the line-currency total by the exchange-rate text, e.g. 1120 at rate 1
            ' stays 1120.
            mLineForeignTotal = mLineCurrencyTtl * txtExchangeRate.Text

            'Dimension Sales
            Dim pOcrCode As String = ""
            ' Flags read from the dimension table decide which of the five ocrCode columns get a
            ' computed value.
            Dim pOcrCode2 As String = ""
            Dim pOcrCode3 As String = ""
            Dim pOcrCode4 As String = ""
            Dim pOcrCode5 As String = ""
            ' "''" is an SQL empty-string literal, so an unused dimension is inserted as
            ' IFNULL((''),'') and stores an empty string.
            Dim dimColumn As String = "''"
            Dim dimColumn2 As String = "''"
            Dim dimColumn3 As String = "''"
            Dim dimColumn4 As String = "''"
            Dim dimColumn5 As String = "''"


            Dim dtS As New DataTable
            ' Flags are matched by the exact dimName text "Dimension 1" to "Dimension 5", and rows
            ' with any other name are ignored. If a name repeats, the last row in dimcode order
            ' wins.
            strSQL = "Select dimName, " &
                      "      ifnull(dimActive,0) as dimActive, " &
                      "      ifnull(DimDesc,'') as DimDesc " &
                      "From dimension Order by dimcode "
            dtS = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
            For Each row In dtS.Rows
                Select Case row("dimName")
                    Case "Dimension 1"
                        pOcrCode = row("dimActive")
                    Case "Dimension 2"
                        pOcrCode2 = row("dimActive")
                    Case "Dimension 3"
                        pOcrCode3 = row("dimActive")
                    Case "Dimension 4"
                        pOcrCode4 = row("dimActive")
                    Case "Dimension 5"
                        pOcrCode5 = row("dimActive")
                End Select
            Next

            If pOcrCode = 1 Then
                Dim dC As New DataTable

                ' Reads a stored SQL expression for the ocrCode column from qfields for module 39.
                ' If several active rows exist the last one is kept; if none, dimColumn keeps its
                ' "''" default.
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode' "

                dC = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dC.Rows
                    dimColumn = row("queryString")
                Next

                ' Placeholders in the stored expression are replaced with the escaped customer
                ' code, the escaped item code and the user code with single quotes doubled. The
                ' result is embedded as a scalar subquery inside IFNULL in the INSERT, so it must
                ' return at most one value. A null result is stored as an empty string.
                dimColumn = Replace(dimColumn, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn = Replace(dimColumn, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn = Replace(dimColumn, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn = "''"
            End If
            ' Dimensions 2 to 5 follow the same pattern as dimension 1, each reading its own
            ' fieldName from qfields.
            If pOcrCode2 = 1 Then
                Dim dc2 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode2' "

                dc2 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc2.Rows
                    dimColumn2 = row("queryString")
                Next

                dimColumn2 = Replace(dimColumn2, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn2 = Replace(dimColumn2, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn2 = Replace(dimColumn2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn2 = "''"
            End If
            If pOcrCode3 = 1 Then
                Dim dc3 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode3' "

                dc3 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc3.Rows
                    dimColumn3 = row("queryString")
                Next

                dimColumn3 = Replace(dimColumn3, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn3 = Replace(dimColumn3, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn3 = Replace(dimColumn3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn3 = "''"
            End If
            If pOcrCode4 = 1 Then
                Dim dc4 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode4' "

                dc4 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc4.Rows
                    dimColumn4 = row("queryString")
                Next

                dimColumn4 = Replace(dimColumn4, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn4 = Replace(dimColumn4, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn4 = Replace(dimColumn4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn4 = "''"
            End If
            If pOcrCode5 = 1 Then
                Dim dc5 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode5' "

                dc5 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc5.Rows
                    dimColumn5 = row("queryString")
                Next

                dimColumn5 = Replace(dimColumn5, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn5 = Replace(dimColumn5, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn5 = Replace(dimColumn5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn5 = "''"
            End If

            ' Single-row insert for a service line, with the values listed in the same order as
            ' the columns. transno is written as an empty string and unitprice receives
            ' mLinetotal. qty is the literal 1, while ItemsPerUnit gets mQty. Wtax is "Y" only
            ' when the customer has a withholding code. The warehouse selection sits inside an SQL
            ' comment, so the stored warehouse is the literal 'MAIN'.
            strSQL = "Insert Into invoicel ( " &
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
                      " Wtax, " &
                      " WtaxAmount, " &
                      " WarrntTmpl, " &
                      " vatinc, " &
                      " dtAdded, " &
                      " ocrCode, " &
                      " ocrCode2, " &
                      " ocrCode3, " &
                      " ocrCode4, " &
                      " ocrCode5 " &
                      " ) " &
                      "Values ( " &
                      " '', " &
                      " '" & Session("brcode") & "', " &
                      " '" & Session("usercd") & "', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)) & "', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)) & "', " &
                      " '" & Replace(Trim(mDocnme), "'", "''") & "', " &
                      " '" & mLinetotal & "', " &
                      " '" & mCurrency & "', " &
                      " '" & CDbl(txtExchangeRate.Text) & "', " &
                      " '" & 1 & "', " &
                      " '', " &
                      " /* '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', */ " &
                      " 'MAIN', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(UCase(mUoM))) & "', " &
                      " '" & mDiscAmount & "', " &
                      " '" & mDiscount & "', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mInvUoM) & "', " &
                      " '" & mQty & "', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mVatGroup) & "', " &
                      " '" & mVatAmount & "', " &
                      " '" & mLineCurrencyTtl & "', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " &
                      " '" & mLineForeignTotal & "', " &
                      " '" & IIf(mWtaxCode = "", "N", "Y") & "', " &
                      " '" & mEWtax & "', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mWarrantyTemplate) & "', " &
                      " '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboDefVatInc.SelectedValue) & "', " &
                      " now(), " &
                      " IFNULL((" & dimColumn & "),''), " &
                      " IFNULL((" & dimColumn2 & "),''), " &
                      " IFNULL((" & dimColumn3 & "),''), " &
                      " IFNULL((" & dimColumn4 & "),''), " &
                      " IFNULL((" & dimColumn5 & "),'') " &
                     " ) "
            ' The result of RunSQL is not examined here.
            objGlobal.RunSQL(strSQL, Session("dbName"))
        Else

            Dim items As New DataTable
            ' The discount is always zero on this path, so the discount columns store 0.
            mDiscAmount = 0

            ' Replaces non-numeric exchange-rate text before it reaches CDbl and the foreign
            ' total; zero passes through when the currency is PHP.
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = 1
            End If

            ' Same VAT rules as the service path, but with the item's real price. VAT is computed
            ' from mPrice * mQty, not from the exchange-converted mLinetotal. For example, price
            ' 100 with numinsales 12, exclusive at 12 percent, gives 1200 * 0.12 = 144.
            If mVatrate > 0 And mVatCategory = "L" Then
                If UCase(mVatInc) = "Y" Then
                    mVatAmount = mPrice * mQty - mDiscAmount - (mPrice * mQty - mDiscAmount) / (1 + mVatrate / 100)
                Else
                    mVatAmount = (mPrice * mQty - mDiscAmount) * (mVatrate / 100)
                End If
            Else
                mVatAmount = 0
            End If

            Dim Wt_dt As New DataTable

            strSQL = "Select Rate, " &
                                      "       category, " &
                                      "       BaseType " &
                                  "FRom withholdingtax Where wtcode = '" & mWtaxCode & "' " &
                                  "   and effecDate < now() Order by effecdate desc Limit 1"

            ' Same net or gross base rules as the service path. For the 1200 exclusive line with
            ' 144 VAT at 1 percent, the net base gives 12 and the gross base gives (1200 + 144) *
            ' 0.01 = 13.44.
            Wt_dt = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
            For Each row In Wt_dt.Rows
                If Trim(row("BaseType")) = "N" Then
                    If UCase(mVatInc) = "Y" Then
                        mEWtax = ((mPrice * mQty) - mDiscAmount - mVatAmount) * (row("rate") / 100)
                    Else
                        mEWtax = ((mPrice * mQty) - mDiscAmount) * (row("rate") / 100)
                    End If
                Else ' based on gross
                    If UCase(mVatInc) = "Y" Then
                        mEWtax = ((mPrice * mQty) - mDiscAmount) * (row("rate") / 100)
                    Else
                        mEWtax = ((mPrice * mQty) - mDiscAmount + mVatAmount) * (row("rate") / 100)
                    End If
                End If
                If Trim(row("category")) = "I" Then
                    mEWtax = mEWtax
                Else
                    mEWtax = mEWtax
                End If

            Next

            ' With the example above, exclusive gives 1200 + 144 = 1344. Inclusive would leave
            ' 1200, which then contains VAT of about 128.57.
            If UCase(mVatInc) = "Y" Then
                mLineCurrencyTtl = mPrice * mQty - mDiscAmount
            Else
                mLineCurrencyTtl = mPrice * mQty - mDiscAmount + mVatAmount
            End If

            ' As on the service path, the foreign total multiplies by the exchange-rate text,
            ' which is numeric by this point.
            mLineForeignTotal = mLineCurrencyTtl * txtExchangeRate.Text

            'Dimension Sales
            Dim pOcrCode As String = ""
            Dim pOcrCode2 As String = ""
            Dim pOcrCode3 As String = ""
            Dim pOcrCode4 As String = ""
            Dim pOcrCode5 As String = ""
            Dim dimColumn As String = "''"
            Dim dimColumn2 As String = "''"
            Dim dimColumn3 As String = "''"
            Dim dimColumn4 As String = "''"
            Dim dimColumn5 As String = "''"


            Dim dtS As New DataTable
            strSQL = "Select dimName, " &
                      "      ifnull(dimActive,0) as dimActive, " &
                      "      ifnull(DimDesc,'') as DimDesc " &
                      "From dimension Order by dimcode "
            dtS = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
            ' Same dimension flag mapping as in the service path.
            For Each row In dtS.Rows
                Select Case row("dimName")
                    Case "Dimension 1"
                        pOcrCode = row("dimActive")
                    Case "Dimension 2"
                        pOcrCode2 = row("dimActive")
                    Case "Dimension 3"
                        pOcrCode3 = row("dimActive")
                    Case "Dimension 4"
                        pOcrCode4 = row("dimActive")
                    Case "Dimension 5"
                        pOcrCode5 = row("dimActive")
                End Select
            Next

            ' Dimension expressions are resolved once with the parent item code, and the same text
            ' is reused in both SELECTs below. Raw-material rows therefore get dimensions computed
            ' for the parent item, not for their own item codes.
            If pOcrCode = 1 Then
                Dim dC As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode' "

                dC = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dC.Rows
                    dimColumn = row("queryString")
                Next

                dimColumn = Replace(dimColumn, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn = Replace(dimColumn, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn = Replace(dimColumn, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn = "''"
            End If
            If pOcrCode2 = 1 Then
                Dim dc2 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode2' "

                dc2 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc2.Rows
                    dimColumn2 = row("queryString")
                Next

                dimColumn2 = Replace(dimColumn2, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn2 = Replace(dimColumn2, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn2 = Replace(dimColumn2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn2 = "''"
            End If
            If pOcrCode3 = 1 Then
                Dim dc3 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode3' "

                dc3 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc3.Rows
                    dimColumn3 = row("queryString")
                Next

                dimColumn3 = Replace(dimColumn3, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn3 = Replace(dimColumn3, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn3 = Replace(dimColumn3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn3 = "''"
            End If
            If pOcrCode4 = 1 Then
                Dim dc4 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode4' "

                dc4 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc4.Rows
                    dimColumn4 = row("queryString")
                Next

                dimColumn4 = Replace(dimColumn4, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn4 = Replace(dimColumn4, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn4 = Replace(dimColumn4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn4 = "''"
            End If
            If pOcrCode5 = 1 Then
                Dim dc5 As New DataTable

                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 39 & "' " &
                  "   and fieldName = 'ocrCode5' "

                dc5 = objGlobal.GetSQLQuery(strSQL, Session("dbName"))
                For Each row In dc5.Rows
                    dimColumn5 = row("queryString")
                Next

                dimColumn5 = Replace(dimColumn5, "@customerCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)))
                dimColumn5 = Replace(dimColumn5, "@itemCode", MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)))
                dimColumn5 = Replace(dimColumn5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                dimColumn5 = "''"
            End If

            ' INSERT ... SELECT combining two queries with UNION ALL. The first SELECT writes the
            ' sold item itself with bomID '0' and bomClass 'FG'. The second writes one 'RM' row
            ' per bomrawmaterials entry for mBomID. Each such row takes code, name, unit price and
            ' inventory UoM from Item, quantity 1 * b.qty, and zero VAT, totals and withholding.
            ' Both SELECTs must list values in the column-list order, which here puts dtAdded,
            ' bomID and bomClass right after UoMCode.
            strSQL = "Insert Into invoicel ( " &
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
                  " Wtax, " &
                  " WtaxAmount, " &
                  " WarrntTmpl, " &
                  " vatinc, " &
                  " ocrCode, " &
                  " ocrCode2, " &
                  " ocrCode3, " &
                  " ocrCode4, " &
                  " ocrCode5 " &
                  " )      " &
                  "(      SELECT    " &
                  "     '', " & _
                  "       '" & Session("brcode") & "', " & _
                  "       '" & Session("usercd") & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)) & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mItemcode)) & "', " & _
                  "       '" & Replace(Trim(mDocnme), "'", "''") & "', " & _
                  "       '" & mLinetotal & "', " & _
                  "       '" & mCurrency & "', " & _
                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                  "       '" & 1 & "', " & _
                  "       '', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(UCase(mUoM))) & "', " & _
                  "       now(), " & _
                  "       '" & 0 & "', " & _
                  "       'FG', " & _
                  "       '" & mDiscAmount & "', " & _
                  "       '" & mDiscount & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mInvUoM) & "', " & _
                  "       '" & mQty & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mVatGroup) & "', " & _
                  "       '" & mVatAmount & "', " & _
                  "       '" & mLineCurrencyTtl & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                  "       '" & mLineForeignTotal & "', " & _
                  "       '" & IIf(mWtaxCode = "", "N", "Y") & "', " & _
                  "       '" & mEWtax & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mWarrantyTemplate) & "', " & _
                  "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboDefVatInc.SelectedValue) & "', " & _
                  "       IFNULL((" & dimColumn & "),''), " & _
                  "       IFNULL((" & dimColumn2 & "),''), " & _
                  "       IFNULL((" & dimColumn3 & "),''), " & _
                  "       IFNULL((" & dimColumn4 & "),''), " & _
                  "       IFNULL((" & dimColumn5 & "),'') " & _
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
                 "       '" & mCurrency & "', " & _
                 "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                 "       (" & 1 & " * b.qty) , " & _
                 "       '', " & _
                 "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                 "       b.UoM, " & _
                 "       now(), " & _
                 "       '" & 0 & "', " & _
                 "       'RM', " & _
                 "       '" & 0 & "', " & _
                 "       '" & 0 & "', " & _
                 "       i.inventoryUOM, " & _
                 "       '" & 1 & "', " & _
                 "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mVatGroup) & "', " & _
                 "       0, " & _
                 "       0 , " & _
                 "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                 "       0, " & _
                 "       'N', " & _
                 "       '0', " & _
                 "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mWarrantyTemplate) & "', " & _
                 "       '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboDefVatInc.SelectedValue) & "', " & _
                 "       IFNULL((" & dimColumn & "),''), " & _
                 "       IFNULL((" & dimColumn2 & "),''), " & _
                 "       IFNULL((" & dimColumn3 & "),''), " & _
                 "       IFNULL((" & dimColumn4 & "),''), " & _
                 "       IFNULL((" & dimColumn5 & "),'') " & _
                 "     FROM bomrawmaterials b  " & _
                 "     LEFT JOIN Item i on i.itmcode=b.itemcode  " & _
                 "     Where b.bomID = '" & mBomID & "'   " & _
                 "   ) " & _
                 "  "

            ' One statement inserts the FG row and all of its RM rows. Because Item is LEFT
            ' JOINed, a material code missing from Item still yields a row, with null item fields.
            objGlobal.RunSQL(strSQL, Session("dbName"))

        End If

    End Sub

End Class
