Imports System
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web.HttpContext
Imports System.Web
Imports System.Object
Imports System.Web.UI.Control
Imports System.Data.SqlClient
Imports System.Web.Services

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Adds a quotation line to salesquotationl for the transaction in txtTransNo, and for
    ''' non-Service documents also the item's bill-of-materials components. It reads the customer's
    ''' tax group and price list, then the item's price and units unless the document type is
    ''' Service. It converts the price by the exchange rate for non-PHP currencies, computes VAT and
    ''' totals, and resolves five accounting-dimension subqueries before running one INSERT. Nothing
    ''' is returned; the result is the database rows, and txtExchangeRate may be rewritten to "1".
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim mySQL As String = ""
        ' bp provides both data calls used here. GetSQLQuery returns a DataTable for a SELECT and
        ' RunSQL runs the final INSERT, each against the database named in Session("dbName").
        Dim bp As New BasePage
        Dim dt As New DataTable

        ' Starts at 1 and is overwritten by the item's numinsales. It is stored as ItemsPerUnit,
        ' while the qty column always receives the literal 1.0.
        Dim mQty As Double = 1
        Dim mUOM As String = ""
        Dim mInventoryUoM As String = ""
        Dim mDisc As Double = 0
        Dim mDiscAmount As Double = 0

        Dim mItemname As String = ""

        Dim mVatAmount As Double = 0
        ' Nothing below changes this, so the currencyCode column is always "PHP". The currency
        ' picked in cboCurrency is stored separately as lineCurrency.
        Dim mCurrencyCode As String = "PHP"

        Dim mItemgrp As String = ""

        ' mUnitPrice is the raw price-list value. mPrice is mUnitPrice times numinsales, then
        ' exchange-converted, and it is stored as unitprice. VAT and totals below are computed
        ' from mUnitPrice * mQty, not from mPrice.
        Dim mUnitPrice As Double = 0
        Dim mNetAmount As Double = 0
        Dim mLineTotal As Double = 0
        Dim mPrice As Double = 0
        Dim mCustVatGroup As String = ""
        Dim mTaxRate As Double = 0
        Dim mTaxCode As String = ""
        Dim mCustListName As String = ""

        Dim mIsSalesBom As String = ""
        Dim mBomID As String = ""

        ' Only "Y" selects the inclusive VAT formula; the customer's VAT group sets it below.
        Dim mIsTaxInclusive As String = "N"
        Dim mWarrntTmpl As String = ""

        Dim myTable As New DataTable

        ' The left joins keep the customer row even without a tax group or price list. The IFNULL
        ' defaults then give rate 0, which disables VAT, and an empty list name, so the price-list
        ' join in the item query matches nothing.
        mySQL = "select  ifnull(c.ECVatGroup,'') as ECVatGroup, " &
                "         ifnull(t.name,'L') as taxName, " &
                "         ifnull(p.listname,'') as listname, " &
                "         ifnull(c.VatStatus,'') as VatStatus, " &
                "         ifnull(t.rate,'0') as rate" &
                " From Customer c" &
                " Left Join TaxGroup T on c.ECVatGroup = T.code" &
                " Left Join pricelist P on c.listnum=P.listnum" &
                " where c.code = '" & EscapeSqlText(VB.Trim(txtCustomerCode.Text)) & "' "

        myTable = bp.GetSQLQuery(mySQL, Session("dbName"))

        ' If the customer code matches no row, the loop does not run and every customer value
        ' keeps its default: no VAT, exclusive, empty list. If several rows match, the last one
        ' read wins.
        For Each row As Object In myTable.Rows
            mCustVatGroup = row("ECVatGroup")
            mTaxRate = row("rate")
            mTaxCode = row("VatStatus")
            mCustListName = row("listname")

            ' The comparison is done in upper case, so "vat03" also marks the customer's prices as
            ' tax-inclusive.
            If UCase(mCustVatGroup) = "VAT03" Then
                mIsTaxInclusive = "Y"
            End If
        Next


        ' Service lines skip the item master lookup. Price, name, group and units stay blank or
        ' zero, so the inserted line starts with a zero price.
        If cboDocType.SelectedValue = "Service" Then

            mUnitPrice = 0
            mItemname = ""
            mUOM = ""
            mItemgrp = ""
            mInventoryUoM = ""
            mIsSalesBom = "FG"
            ' Assigned to a String, so mBomID holds the text "0".
            mBomID = 0
            mQty = 1

            mPrice = 0


        Else

            ' The price comes from prclst, matched on the customer's list name and the session
            ' branch. Because of the LEFT JOIN, an item with no matching price still returns a
            ' row, with price 0. Only active items match; an unknown or inactive code returns no
            ' row and leaves the defaults (empty name, price 0, quantity 1).
            mySQL = "SELECT ifnull(p.price,0) as price, " &
               "       ifnull(i.itmnme,'') as itmnme, " &
               "       ifnull(i.salesUOM,'') as salesUOM, " &
               "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " &
               "       ifnull(i.numinsales,1) as numinsales, " &
               "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " &
               "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                "       ifnull(i.bomID,0) as bomID, " &
               "       ifnull(i.WarrntTmpl,'') as WarrntTmpl " &
               "FROM ITEM i " &
               "LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & VB.Replace(mCustListName, "'", "''") & "' and p.brcode='" & Session("brcode") & "' " &
               "Where i.itmcode = '" & VB.Replace(mItemcode, "'", "''") & "' and i.isactive=1 "

            dt = bp.GetSQLQuery(mySQL, Session("dbName"))

            ' If prclst holds more than one price for the item, list and branch, the join returns
            ' several rows and the values of the last row read are kept.
            For Each row As Object In dt.Rows

                mUnitPrice = row("price")
                mItemname = row("itmnme")
                mUOM = row("salesUOM")
                mItemgrp = row("itmsgrpcod")
                mInventoryUoM = row("inventoryUoM")
                mIsSalesBom = row("isSalesBom")
                mBomID = row("bomID")
                ' numinsales defaults to 1 when null. It is both the multiplier from mUnitPrice to
                ' mPrice and the value written to ItemsPerUnit.
                mQty = row("numinsales")
                mWarrntTmpl = row("WarrntTmpl")

                ' Example: price 10 and numinsales 12 give mPrice 120.
                mPrice = mUnitPrice * mQty
            Next

        End If

        ' Only non-PHP currencies are converted. For PHP, the exchange-rate text is used unchecked
        ' by the CDbl calls further down, so it must already hold a number.
        If cboCurrency.SelectedValue <> "PHP" Then
            ' A non-numeric or zero rate is written back to the textbox as "1". The user then sees
            ' the rate actually applied, and the later CDbl calls in this path cannot fail.
            If VB.IsNumeric(txtExchangeRate.Text) = False Then
                txtExchangeRate.Text = "1"
            End If
            If CDbl(txtExchangeRate.Text) = 0 Then
                txtExchangeRate.Text = "1"
            End If

            ' Example: mPrice 120 at rate 0.5 becomes 60; mUnitPrice stays unconverted.
            mPrice = mPrice * CDbl(txtExchangeRate.Text)
        End If

        ' This checks the same selection a second time. The Service branch inserts one line; the
        ' other branch inserts the item plus its BOM components.
        If cboDocType.SelectedValue = "Service" Then

            ' Service lines are reset to one unit with no discount and no units of measure,
            ' whatever was set above.
            mUOM = ""
            mInventoryUoM = ""
            mQty = 1
            mDisc = 0

            ' VAT applies only when the tax group's rate is positive and the customer's VatStatus
            ' is "L". On this path mUnitPrice is 0, so VAT, net amount and line totals all come
            ' out 0.
            If mTaxRate > 0 And mTaxCode = "L" Then
                If UCase(mIsTaxInclusive) = "Y" Then
                    ' Inclusive: the VAT is extracted from a gross amount. Example: 112 at 12%
                    ' gives 112 - 112/1.12 = 12.
                    mVatAmount = (mUnitPrice * mQty) - mDisc - ((mUnitPrice * mQty) - mDisc) / (1 + mTaxRate / 100)
                Else
                    ' Exclusive: the VAT is added on top. Example: 100 at 12% gives 12.
                    mVatAmount = (mUnitPrice * mQty - mDisc) * (mTaxRate / 100)
                End If
            Else
                mVatAmount = 0
            End If

            ' An inclusive amount already contains its VAT, so net is gross less discount.
            ' Exclusive net adds the VAT, for example 100 + 12 = 112.
            If UCase(mIsTaxInclusive) = "Y" Then
                mNetAmount = mUnitPrice * mQty - mDisc
            Else
                mNetAmount = (mUnitPrice * mQty - mDisc) + mVatAmount
            End If

            ' Example: net 112 at exchange rate 0.5 gives lineTotalForeign 56. For PHP this relies
            ' on txtExchangeRate already being numeric.
            mLineTotal = mNetAmount * CDbl(txtExchangeRate.Text)

            '------------------ Analysis Tab -----------------------------------------------
            'Dimensions for Accounting
            Dim mAccountingDim1 As String = ""
            Dim mAccountingDim2 As String = ""
            Dim mAccountingDim3 As String = ""
            Dim mAccountingDim4 As String = ""
            Dim mAccountingDim5 As String = ""

            ' Each of these holds SQL text that is later embedded as a subquery in the INSERT. The
            ' default "''" is an empty string literal, so an inactive dimension stores ''.
            Dim mCOASOCRCode1 = "''"
            Dim mCOASOCRCode2 = "''"
            Dim mCOASOCRCode3 = "''"
            Dim mCOASOCRCode4 = "''"
            Dim mCOASOCRCode5 = "''"

            'get the Accounting Dimensions
            Dim anaTable As New DataTable

            ' Only dimName and dimActive are read. Rows named other than "Dimension 1" to
            ' "Dimension 5" are ignored. A flag left empty because its row is missing makes the
            ' CDbl test below raise an exception, so all five rows must exist.
            mySQL = "Select dimName," &
                    "       ifnull(dimActive,0) as dimActive," &
                    "       ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "

            anaTable = bp.GetSQLQuery(mySQL, Session("dbName"))

            For Each row As Object In anaTable.Rows
                Select Case row("dimName")
                    Case "Dimension 1"
                        mAccountingDim1 = row("dimActive")
                    Case "Dimension 2"
                        mAccountingDim2 = row("dimActive")
                    Case "Dimension 3"
                        mAccountingDim3 = row("dimActive")
                    Case "Dimension 4"
                        mAccountingDim4 = row("dimActive")
                    Case "Dimension 5"
                        mAccountingDim5 = row("dimActive")
                End Select
            Next

            'Analysis Dim 1
            If CDbl(mAccountingDim1) = 1 Then
                Dim ocr1Tbl As New DataTable

                ' Reads the configured SQL for the first dimension from qfields under module 33.
                ' If several active rows exist, the last one read is kept. If none exist, the
                ' default "''" remains and the replacements below change nothing.
                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode' "

                ocr1Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In ocr1Tbl.Rows
                    mCOASOCRCode1 = row("queryString")
                Next

                ' Each placeholder is replaced with a trimmed value whose quotes are doubled, so
                ' it can sit inside a string literal in the stored SQL. Any other placeholder text
                ' in the stored query is left as written.
                mCOASOCRCode1 = VB.Replace(mCOASOCRCode1, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mCOASOCRCode1 = VB.Replace(mCOASOCRCode1, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mCOASOCRCode1 = VB.Replace(mCOASOCRCode1, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                ' For an inactive dimension the column receives an empty string.
                mCOASOCRCode1 = "''"
            End If

            'Analysis Dim 2
            If CDbl(mAccountingDim2) = 1 Then
                Dim ocr2Tbl As New DataTable

                ' This is the same lookup as dimension 1 but for the ocrCode2 field. Dimensions 3
                ' to 5 below repeat it with ocrCode3 to ocrCode5.
                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode2' "

                ocr2Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In ocr2Tbl.Rows
                    mCOASOCRCode2 = row("queryString")
                Next

                mCOASOCRCode2 = VB.Replace(mCOASOCRCode2, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mCOASOCRCode2 = VB.Replace(mCOASOCRCode2, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mCOASOCRCode2 = VB.Replace(mCOASOCRCode2, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mCOASOCRCode2 = "''"
            End If

            'Analysis Dim 3
            If CDbl(mAccountingDim3) = 1 Then
                Dim ocr3Tbl As New DataTable

                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode3' "

                ocr3Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In ocr3Tbl.Rows
                    mCOASOCRCode3 = row("queryString")
                Next

                mCOASOCRCode3 = VB.Replace(mCOASOCRCode3, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mCOASOCRCode3 = VB.Replace(mCOASOCRCode3, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mCOASOCRCode3 = VB.Replace(mCOASOCRCode3, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mCOASOCRCode3 = "''"
            End If

            'Analysis Dim 4
            If CDbl(mAccountingDim4) = 1 Then
                Dim ocr4Tbl As New DataTable

                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode4' "

                ocr4Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In ocr4Tbl.Rows
                    mCOASOCRCode4 = row("queryString")
                Next

                mCOASOCRCode4 = VB.Replace(mCOASOCRCode4, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mCOASOCRCode4 = VB.Replace(mCOASOCRCode4, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mCOASOCRCode4 = VB.Replace(mCOASOCRCode4, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mCOASOCRCode4 = "''"
            End If

            'Analysis Dim 5
            If CDbl(mAccountingDim5) = 1 Then
                Dim ocr5Tbl As New DataTable

                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode5' "

                ocr5Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In ocr5Tbl.Rows
                    mCOASOCRCode5 = row("queryString")
                Next

                mCOASOCRCode5 = VB.Replace(mCOASOCRCode5, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mCOASOCRCode5 = VB.Replace(mCOASOCRCode5, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mCOASOCRCode5 = VB.Replace(mCOASOCRCode5, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mCOASOCRCode5 = "''"
            End If
            '------------------ / Analysis Tab -----------------------------------------------

            mySQL = "Insert Into salesquotationl ( " &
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
                    " ) Values ( " &
                    " '" & VB.Replace(VB.Trim(txtTransNo.Text), "'", "''") & "', " &
                    " '" & Session("brcode") & "', " &
                    " '" & Session("usercd") & "', " &
                    " '" & VB.Replace((VB.Trim(mItemcode)), "'", "''") & "', " &
                    " '" & VB.Replace((VB.Trim(mItemcode)), "'", "''") & "', " &
                    " '" & VB.Replace((VB.Trim(mItemname)), "'", "''") & "', " &
                    " '" & mPrice & "', " &
                    " '" & mCurrencyCode & "', " &
                    " '" & CDbl(txtExchangeRate.Text) & "', " &
                    " '" & 1.0 & "', " &
                    " '', " &
                    " '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " &
                    " '" & MySqlHelper.EscapeString(VB.Trim(UCase(mUOM))) & "', " &
                    " '" & mDisc & "', " &
                    " '" & mDiscAmount & "', " &
                    " '" & MySqlHelper.EscapeString(mInventoryUoM) & "', " &
                    " '" & mQty & "', " &
                    " '" & MySqlHelper.EscapeString(mCustVatGroup) & "', " &
                    " '" & mVatAmount & "', " &
                    " '" & mNetAmount & "', " &
                    " '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " &
                    " '" & mLineTotal & "', " &
                    " '" & MySqlHelper.EscapeString(cboDefVatInc.SelectedValue) & "', " &
                    " '" & MySqlHelper.EscapeString(mWarrntTmpl) & "', " &
                    " now(), " &
                    " IFNULL((" & mCOASOCRCode1 & "),''), " &
                    " IFNULL((" & mCOASOCRCode2 & "),''), " &
                    " IFNULL((" & mCOASOCRCode3 & "),''), " &
                    " IFNULL((" & mCOASOCRCode4 & "),''), " &
                    " IFNULL((" & mCOASOCRCode5 & "),'') " &
                    " ) "

            ' Every value is quoted, numbers included. Each dimension query is wrapped as
            ' IFNULL((...),''), so it must act as a scalar subquery returning at most one value,
            ' and a NULL result is stored as ''. serno and itemcd both receive the item code.
            ' bomID and bomClass are not written on this path.
            bp.RunSQL(mySQL, Session("dbName"))

        Else

            Dim mTable As New DataTable

            ' Item lines start without a discount, so discount and discountamount are stored as 0.
            mDisc = 0

                ' This is the Service rule again, but mUnitPrice and mQty now come from the item
                ' row. Example: price 10, numinsales 12, rate 12% exclusive gives VAT = 120 * 0.12
                ' = 14.4.
                If mTaxRate > 0 And mTaxCode = "L" Then
                    If UCase(mIsTaxInclusive) = "Y" Then
                        ' Inclusive example with the same inputs: 120 - 120/1.12 ≈ 12.86, leaving
                        ' 120 as the net amount.
                        mVatAmount = (mUnitPrice * mQty) - mDisc - ((mUnitPrice * mQty) - mDisc) / (1 + mTaxRate / 100)
                    Else
                        mVatAmount = (mUnitPrice * mQty - mDisc) * (mTaxRate / 100)
                    End If
                Else
                    mVatAmount = 0
                End If

                If UCase(mIsTaxInclusive) = "Y" Then
                mNetAmount = mUnitPrice * mQty - mDisc
            Else
                ' Continuing the exclusive example: net = 120 + 14.4 = 134.4.
                mNetAmount = (mUnitPrice * mQty - mDisc) + mVatAmount
            End If

            ' Example: 134.4 at exchange rate 2 gives 268.8. As in the Service branch, a PHP rate
            ' reaches this CDbl without the check above.
            mLineTotal = mNetAmount * CDbl(txtExchangeRate.Text)


            '------------------ Analysis Tab -----------------------------------------------
            'Dimensions for Accounting
            Dim mAccountingDim1 As String = ""
            Dim mAccountingDim2 As String = ""
            Dim mAccountingDim3 As String = ""
            Dim mAccountingDim4 As String = ""
            Dim mAccountingDim5 As String = ""

            ' These play the role that mCOASOCRCode1 to 5 play in the Service branch and feed both
            ' SELECTs of the insert below.
            Dim mDim1OCR = "''"
            Dim mDim2OCR = "''"
            Dim mDim3OCR = "''"
            Dim mDim4OCR = "''"
            Dim mDim5OCR = "''"

            'get the Accounting Dimensions
            Dim anaTable As New DataTable

            ' The dimension table is read again on every call, so changes to it take effect on the
            ' next line added.
            mySQL = "Select dimName," &
                    "       ifnull(dimActive,0) as dimActive," &
                    "       ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "

            anaTable = bp.GetSQLQuery(mySQL, Session("dbName"))

            For Each row As Object In anaTable.Rows
                Select Case row("dimName")
                    Case "Dimension 1"
                        mAccountingDim1 = row("dimActive")
                    Case "Dimension 2"
                        mAccountingDim2 = row("dimActive")
                    Case "Dimension 3"
                        mAccountingDim3 = row("dimActive")
                    Case "Dimension 4"
                        mAccountingDim4 = row("dimActive")
                    Case "Dimension 5"
                        mAccountingDim5 = row("dimActive")
                End Select
            Next

            'Analysis Dim 1
            If CDbl(mAccountingDim1) = 1 Then
                Dim dime1Tbl As New DataTable

                ' Same qfields lookup as dimension 1 of the Service branch. When changing
                ' placeholders or module numbers, both copies must be changed together.
                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode' "

                dime1Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In dime1Tbl.Rows
                    mDim1OCR = row("queryString")
                Next

                ' Uses the same three placeholders as the Service branch. The result is reused for
                ' the parent row and for every component row.
                mDim1OCR = VB.Replace(mDim1OCR, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mDim1OCR = VB.Replace(mDim1OCR, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mDim1OCR = VB.Replace(mDim1OCR, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mDim1OCR = "''"
            End If

            'Analysis Dim 2
            If CDbl(mAccountingDim2) = 1 Then
                Dim dime2Tbl As New DataTable

                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode2' "

                dime2Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In dime2Tbl.Rows
                    mDim2OCR = row("queryString")
                Next

                mDim2OCR = VB.Replace(mDim2OCR, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mDim2OCR = VB.Replace(mDim2OCR, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mDim2OCR = VB.Replace(mDim2OCR, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mDim2OCR = "''"
            End If

            'Analysis Dim 3
            If CDbl(mAccountingDim3) = 1 Then
                Dim dime3Tbl As New DataTable

                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode3' "

                dime3Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In dime3Tbl.Rows
                    mDim3OCR = row("queryString")
                Next

                mDim3OCR = VB.Replace(mDim3OCR, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mDim3OCR = VB.Replace(mDim3OCR, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mDim3OCR = VB.Replace(mDim3OCR, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mDim3OCR = "''"
            End If

            'Analysis Dim 4
            If CDbl(mAccountingDim4) = 1 Then
                Dim dime4Tbl As New DataTable

                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode4' "

                dime4Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In dime4Tbl.Rows
                    mDim4OCR = row("queryString")
                Next

                mDim4OCR = VB.Replace(mDim4OCR, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mDim4OCR = VB.Replace(mDim4OCR, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mDim4OCR = VB.Replace(mDim4OCR, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mDim4OCR = "''"
            End If

            'Analysis Dim 5
            If CDbl(mAccountingDim5) = 1 Then
                Dim dime5Tbl As New DataTable

                mySQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 33 & "' " &
                        "   and fieldName = 'ocrCode5' "

                dime5Tbl = bp.GetSQLQuery(mySQL, Session("dbName"))

                For Each row As Object In dime5Tbl.Rows
                    mDim5OCR = row("queryString")
                Next

                mDim5OCR = VB.Replace(mDim5OCR, "@customerCode", VB.Trim(VB.Replace(txtCustomerCode.Text, "'", "''")))
                mDim5OCR = VB.Replace(mDim5OCR, "@itemCode", VB.Trim(VB.Replace(mItemcode, "'", "''")))
                mDim5OCR = VB.Replace(mDim5OCR, "@usercd", VB.Trim(VB.Replace(Session("usercd"), "'", "''")))
            Else
                mDim5OCR = "''"
            End If
            '------------------ / Analysis Tab -----------------------------------------------

            mySQL = "Insert Into salesquotationl ( " &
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
                        " )  " &
                        "SELECT " &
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
                        "   ocrCode5 " &
                        "  From " &
                        "   (  " &
                        "     (  " &
                        "        SELECT  " &
                        "           '" & VB.Replace(VB.Trim(txtTransNo.Text), "'", "''") & "' as transno, " &
                        "           '" & Session("brcode") & "' as brcode, " &
                        "           '" & Session("usercd") & "' as usercd, " &
                        "           '" & VB.Replace(VB.Trim(mItemcode), "'", "''") & "' as serno, " &
                        "           '" & VB.Replace(VB.Trim(mItemcode), "'", "''") & "' as itemcd, " &
                        "           '" & VB.Replace(VB.Trim(mItemname), "'", "''") & "' as itemnm, " &
                        "           '" & mPrice & "' as unitprice, " &
                        "           '" & mCurrencyCode & "' as currencyCode, " &
                        "           '" & CDbl(txtExchangeRate.Text) & "' as exchangeRate, " &
                        "           '" & 1.0 & "' as qty, " &
                        "           '' as lnstatus, " &
                        "           '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "' as wrhse, " &
                        "           '" & MySqlHelper.EscapeString(VB.Trim(UCase(mUOM))) & "' as UoMCode, " &
                        "           now() as dtAdded, " &
                        "           '" & mBomID & "' as bomID, " &
                        "           'FG' as bomClass, " &
                        "           '" & mDisc & "' as discount, " &
                        "           '" & mDiscAmount & "' as discountamount, " &
                        "           '" & MySqlHelper.EscapeString(mInventoryUoM) & "' as inventoryUOM, " &
                        "           '" & mQty & "' as ItemsPerUnit, " &
                        "           '" & MySqlHelper.EscapeString(mCustVatGroup) & "' as taxCode, " &
                        "           '" & mVatAmount & "' as taxAmount, " &
                        "           '" & mNetAmount & "' as lineTotalLocal, " &
                        "           '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "' as lineCurrency, " &
                        "           '" & mLineTotal & "' as lineTotalForeign, " &
                        "           '" & MySqlHelper.EscapeString(mWarrntTmpl) & "' as WarrntTmpl, " &
                        "           '" & MySqlHelper.EscapeString(cboDefVatInc.SelectedValue) & "' as vatInc, " &
                        "           IFNULL((" & mDim1OCR & "),'') as ocrCode, " &
                        "           IFNULL((" & mDim2OCR & "),'') as ocrCode2, " &
                        "           IFNULL((" & mDim3OCR & "),'') as ocrCode3, " &
                        "           IFNULL((" & mDim4OCR & "),'') as ocrCode4, " &
                        "           IFNULL((" & mDim5OCR & "),'') as ocrCode5, " &
                        "           0 as orderno " &
                        "       ) " &
                        "       UNION ALL " &
                        "       ( " &
                        "         SELECT  " &
                        "           '" & VB.Replace(VB.Trim(txtTransNo.Text), "'", "''") & "' as transno, " &
                        "           '" & Session("brcode") & "' as brcode, " &
                        "           '" & Session("usercd") & "' as usercd, " &
                        "           i.itmcode as serno, " &
                        "           i.itmcode as itemcd, " &
                        "           i.itmnme as itemnm, " &
                        "           i.unitprice as unitprice, " &
                        "           '" & mCurrencyCode & "' as currencyCode, " &
                        "           '" & CDbl(txtExchangeRate.Text) & "' as exchangeRate, " &
                        "           (" & 1.0 & " * b.qty) as qty, " &
                        "           '' as lnstatus, " &
                        "           '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "' as wrhse, " &
                        "           b.UoM as UoMCode, " &
                        "           now() as dtAdded, " &
                        "           '" & mBomID & "' as bomID, " &
                        "           'FG' as bomClass, " &
                        "           '" & 0 & "' as discount, " &
                        "           '" & 0 & "' as discountamount, " &
                        "           i.inventoryUOM as inventoryUOM, " &
                        "           '" & 1 & "' as ItemsPerUnit, " &
                        "           '" & MySqlHelper.EscapeString(mCustVatGroup) & "' as taxCode, " &
                        "           0 as taxAmount, " &
                        "           0 as lineTotalLocal, " &
                        "           '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "' as lineCurrency, " &
                        "           0 as lineTotalForeign, " &
                        "           '" & MySqlHelper.EscapeString(mWarrntTmpl) & "' as WarrntTmpl, " &
                        "           '" & MySqlHelper.EscapeString(cboDefVatInc.SelectedValue) & "' as vatInc, " &
                        "           IFNULL((" & mDim1OCR & "),'') as ocrCode, " &
                        "           IFNULL((" & mDim2OCR & "),'') as ocrCode2, " &
                        "           IFNULL((" & mDim3OCR & "),'') as ocrCode3, " &
                        "           IFNULL((" & mDim4OCR & "),'') as ocrCode4, " &
                        "           IFNULL((" & mDim5OCR & "),'') as ocrCode5, " &
                        "           1 as orderno " &
                        "         FROM bomrawmaterials b  " &
                        "         LEFT JOIN Item i on i.itmcode=b.itemcode  " &
                        "         Where b.bomID = '" & mBomID & "' and b.bomID <> '0'  " &
                        "       ) " &
                        " ) as t " &
                        " Order by t.orderno "

            ' Runs INSERT ... SELECT over a UNION ALL. The orderno 0 row is the chosen item with
            ' its computed price, VAT and totals. Each bomrawmaterials row for mBomID adds a
            ' component line: Item.unitprice, b.qty, b.UoM, zero discount, VAT and totals,
            ' ItemsPerUnit 1. When mBomID is "0", the b.bomID <> '0' filter drops all components.
            ' The LEFT JOIN keeps components missing from Item, with null item fields. Ordering by
            ' orderno puts the parent first; orderno itself is not inserted.
            bp.RunSQL(mySQL, Session("dbName"))

        End If

    End Sub
End Class
