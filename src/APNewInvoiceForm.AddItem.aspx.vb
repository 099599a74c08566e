Imports System.Data
Imports VBDBHelper.DBHelper
Imports QCore
Imports Newtonsoft.Json

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds one new invoice line for the vendor in txtVendorCode and the given item code. It
    ''' reads the vendor's tax group, price list and withholding code, then prices the item, or uses
    ''' zero for the Service document type. It works out the tax and withholding amounts and the
    ''' line totals, resolves up to five dimension codes through configured queries, and inserts
    ''' into apinvoicel with an empty transno. For inventory items the same statement also inserts
    ''' one raw-material row for each component of the item's BOM.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim lsSQL As String = ""
        Dim mydb As BasePage = New BasePage
        Dim mytable As DataTable = New DataTable
        ' Starts at 1 so that service lines, and items with no matching row, are priced as one
        ' unit.
        Dim mpackagingQty As Double = 1
        Dim mpUOM As String = ""
        Dim mInvUOM As String = ""
        Dim mDBPrice As Double = 0
        Dim mVatGrp As String = ""
        Dim VatStatus As String = ""
        Dim mWTax As Double = 0
        Dim MWTaxAmount As Double = 0
        ' Stays PHP in all the shown code, and it is what both inserts write into the currencyCode
        ' column.
        Dim mListName As String = "PHP"
        Dim mVatAmount As Double = 0
        Dim mLineTotLocal As Double = 0
        Dim mLineTotForeign As Double = 0
        Dim mPriceListName As String = ""
        Dim mcode As String = ""
        Dim mUOMCode As String = ""
        Dim mSalesBom As String = ""
        Dim mBomID As String = ""
        Dim muprice As Double = 0
        '------------------------------------------------------
        Dim mWTaxCode As String = ""
        Dim MWTaxAmnt As Double = 0
        ' Set to N and never reassigned here, so each If UCase(mwtaxable) = "Y" test below takes
        ' its Else branch.
        Dim mwtaxable As String = "N"
        Dim dt As DataTable = New DataTable
        ' These three values are escaped once here because they are spliced directly into the
        ' quoted values of both INSERT statements.
        Dim mWhse As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboWarehouse.SelectedValue)
        Dim mLineCurrency As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboCurrency.SelectedValue)
        Dim mVatInc As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(cboDefVatInc.SelectedValue)

        ' The left joins keep the vendor row even when it has no tax group or price list, and
        ' ifnull supplies the defaults: taxName L, rate 0, empty list name. An unknown vendor code
        ' returns no row, which leaves every vendor setting at its initial value.
        lsSQL = "select  " _
            & "ifnull(c.ECVatGroup,'') as ECVatGroup, " _
            & "         ifnull(t.name,'L') as taxName, " _
            & "         ifnull(p.listname,'') as listname, " _
            & "         ifnull(c.VatStatus,'') as VatStatus, " _
            & "         ifnull(c.WtCode,'') as WtCode, " _
            & "         ifnull(t.rate,'0') as rate " _
            & "From Vendor c Left Join TaxGroup T " _
            & "on c.ECVatGroup = T.code Left Join pricelist P on c.listnum=P.listnum where c.code = '" + SqlText(Trim(txtVendorCode.Text)) + "' "

        dt = mydb.GetSQLQuery(lsSQL, Session("dbName"))
        ' If the joins yield several rows, the last row read supplies the settings.
        For Each row As DataRow In dt.Rows
            mVatGrp = row("ECVatGroup")
            ' The tax group's rate becomes mWTax, and mWTax drives MWTaxAmount below whenever the
            ' vendor's VatStatus is L.
            mWTax = row("rate")
            VatStatus = row("VatStatus")
            mPriceListName = row("listname")
            ' An empty WtCode makes the withholding lookup find nothing, so MWTaxAmnt stays 0 and
            ' the Wtax column is written as N.
            mWTaxCode = row("wtcode")
        Next

        ' Service lines skip the item lookup. With mDBPrice at 0, every amount computed from it
        ' below also comes out as 0.
        If cboDocType.SelectedValue = "Service" Then
            mDBPrice = 0
            mcode = ""
            mpUOM = ""
            mUOMCode = ""
            mInvUOM = ""
            mSalesBom = "FG"
            ' mBomID is a String, so this zero is stored as the text "0".
            mBomID = 0
            mpackagingQty = 1
            muprice = 0
        Else

            ' The price comes from prclst for the vendor's price list and the session branch. The
            ' left join keeps an active item that has no price row, and ifnull turns its price
            ' into 0. An inactive or unknown item returns no row, which leaves the name empty, the
            ' price 0 and the packaging quantity 1.
            lsSQL = "SELECT ifnull(p.price,0) as price, " _
                        & "       ifnull(i.itmnme,'') as itmnme, " _
                        & "       ifnull(i.purchasingUOM,'') as purchasingUOM, " _
                        & "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " _
                        & "       ifnull(i.numinbuy,1) as numinbuy, " _
                        & "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " _
                        & "       ifnull(i.isSalesBom,0) as isSalesBom, " _
                        & "       ifnull(i.bomID,0) as bomID FROM ITEM i " _
                        & "LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & SqlText(mPriceListName) & "' and p.brcode='" & Session("brcode") & "' " _
                        & "Where i.itmcode = '" & SqlText(mItemcode) & "' and i.isactive=1 "
            mytable = mydb.GetSQLQuery(lsSQL, Session("dbName"))
            ' If several price rows match, the last row read sets the values.
            For Each row As DataRow In mytable.Rows
                mDBPrice = row("price")
                mcode = row("itmnme")
                mpUOM = row("purchasingUOM")
                mUOMCode = row("itmsgrpcod")
                mInvUOM = row("inventoryUoM")
                mSalesBom = row("isSalesBom")
                mBomID = row("bomID")
                mpackagingQty = row("numinbuy")
                ' The unit price is the price per purchasing unit. For example, price 12.50 with
                ' numinbuy 24 gives 300.
                muprice = mDBPrice * mpackagingQty
            Next


        End If

        ' For any currency other than PHP, a non-numeric rate or a rate of zero is first reset to
        ' 1 so that the CDbl calls here and later cannot fail. The result is then used as a
        ' multiplier: 300 at rate 56 gives 16800. Only muprice is converted; the line totals below
        ' are built from mDBPrice.
        If cboCurrency.SelectedValue <> "PHP" Then
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = "1"
            End If
            If CDbl(txtExchangeRate.Text) = 0 Then
                txtExchangeRate.Text = "1"
            End If
            muprice = CDbl(muprice) * CDbl(txtExchangeRate.Text)
        End If
        '-------------------fields with settings ----------------------------------------
        Dim mDimension As DataTable


        ' The Service and inventory branches compute their amounts with the same formulas. They
        ' differ in the INSERT: only the inventory branch writes bomID and bomClass and adds the
        ' BOM component rows.
        If cboDocType.SelectedValue = "Service" Then

            mpUOM = ""
            mInvUOM = ""
            mpackagingQty = 1
            ' mVatAmount stays 0 and is written into the discount column of the inserted line.
            mVatAmount = 0


            '===============updated computation in vat inclusive=========================
            If mWTax > 0 And VatStatus = "L" Then
                If UCase(mwtaxable) = "Y" Then
                    ' This formula takes the rate's share out of an amount that already includes
                    ' it. For example, 1120 at rate 12 gives 1120 - 1120/1.12 = 120.
                    MWTaxAmount = ((mDBPrice * mpackagingQty) - mVatAmount) - ((mDBPrice * mpackagingQty) - mVatAmount) / (1 + (mWTax / 100))
                Else
                    ' This formula adds the rate on top of the amount. For example, 1000 at rate
                    ' 12 gives 120.
                    MWTaxAmount = ((mDBPrice * mpackagingQty) - mVatAmount) * (mWTax / 100)
                End If
            Else
                MWTaxAmount = 0
            End If

            ' The rate is checked again because a PHP line skips the earlier reset, and the CDbl
            ' in the line-total step needs a numeric value.
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = 1
            End If
            Dim mwtaxdt As DataTable = New DataTable
            ' Picks the single latest withholding rate whose effective date is already past. With
            ' no matching row the loop body never runs and MWTaxAmnt stays 0.
            lsSQL = "Select Rate, " _
                & "       category, " _
                & "       BaseType FRom withholdingtax Where wtcode = '" & mWTaxCode & "' " _
                & "   and effecDate < now() Order by effecdate desc Limit 1"
            mwtaxdt = mydb.GetSQLQuery(lsSQL, Session("dbName"))
            For Each row As DataRow In mwtaxdt.Rows
                ' With BaseType N the base is the line amount alone; any other BaseType adds
                ' MWTaxAmount to the base. For example, amount 1000, MWTaxAmount 120 and rate 2
                ' give 20 for N, but 1120 × 0.02 = 22.40 otherwise.
                If Trim(row("BaseType")) = "N" Then
                    If UCase(mwtaxable) = "Y" Then
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount) - MWTaxAmount) * (row("rate") / 100)
                    Else
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount)) * (row("rate") / 100)
                    End If
                Else
                    If UCase(mwtaxable) = "Y" Then
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount)) * (row("rate") / 100)
                    Else
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount) + MWTaxAmount) * (row("rate") / 100)
                    End If
                End If

                If Trim(row("category")) = "I" Then
                    MWTaxAmnt = MWTaxAmnt
                Else
                    MWTaxAmnt = MWTaxAmnt
                End If
            Next
            ' With mwtaxable at N, the line total includes MWTaxAmount: 1000 + 120 = 1120.
            If UCase(mwtaxable) = "Y" Then
                mLineTotForeign = (mDBPrice * (mpackagingQty)) - mVatAmount
            Else
                mLineTotForeign = (mDBPrice * (mpackagingQty)) - mVatAmount + MWTaxAmount
            End If

            ' The second total is the first total times the exchange rate. For example, 1120 at
            ' rate 1 stays 1120.
            mLineTotLocal = (mLineTotForeign * CDbl(txtExchangeRate.Text))

            '================================================================

            Dim mdimensionCode1 As String = ""
            Dim mdimensionCode2 As String = ""
            Dim mdimensionCode3 As String = ""
            Dim mdimensionCode4 As String = ""
            Dim mdimensionCode5 As String = ""
            ' Each OCR value defaults to the SQL literal '', so IFNULL(('') ,'') in the INSERT
            ' writes an empty code for an inactive dimension.
            Dim mOcrCode As String = "''"
            Dim mOcrCode2 As String = "''"
            Dim mOcrCode3 As String = "''"
            Dim mOcrCode4 As String = "''"
            Dim mOcrCode5 As String = "''"


            mDimension = New DataTable
            lsSQL = "Select dimName, " _
                & "      ifnull(dimActive,0) as dimActive, " _
                & "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
            ' Reads each dimension's active flag. Rows whose dimName is none of the five handled
            ' names are ignored.
            mDimension = mydb.GetSQLQuery(lsSQL, Session("dbName"))
            For Each row As DataRow In mDimension.Rows
                Select Case row("dimName")
                    Case "Dimension 1"
                        ' The flag is stored as a string and then compared numerically with 1 in
                        ' the checks below.
                        mdimensionCode1 = row("dimActive")
                    Case "Dimension 2"
                        mdimensionCode2 = row("dimActive")
                    Case "Dimension 3"
                        mdimensionCode3 = row("dimActive")
                    Case "Dimension 4"
                        mdimensionCode4 = row("dimActive")
                    Case "Dimension 5"
                        mdimensionCode5 = row("dimActive")
                End Select
            Next
            ''---------------------------------ocr query start-----------------------------
            If mdimensionCode1 = 1 Then
                Dim mdt As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode' "
                mdt = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt.Rows
                    mOcrCode = row("queryString")
                Next
                ' Placeholders in the stored query are filled with escaped vendor code, item code
                ' and session user values, because the result runs as plain SQL text.
                mOcrCode = Replace(mOcrCode, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode = Replace(mOcrCode, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode = Replace(mOcrCode, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode = "''"
            End If
            ' Dimension 2 follows the same pattern, using the qfields entry ocrCode2.
            If mdimensionCode2 = 1 Then
                Dim mdt2 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode2' "
                mdt2 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt2.Rows
                    mOcrCode2 = row("queryString")
                Next
                mOcrCode2 = Replace(mOcrCode2, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode2 = Replace(mOcrCode2, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode2 = Replace(mOcrCode2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode2 = "''"
            End If
            ' Dimension 3 follows the same pattern, using ocrCode3.
            If mdimensionCode3 = 1 Then
                Dim mdt3 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode3' "
                mdt3 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt3.Rows
                    mOcrCode3 = row("queryString")
                Next
                mOcrCode3 = Replace(mOcrCode3, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode3 = Replace(mOcrCode3, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode3 = Replace(mOcrCode3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode3 = "''"
            End If
            ' Dimension 4 follows the same pattern, using ocrCode4.
            If mdimensionCode4 = 1 Then
                Dim mdt4 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode4' "
                mdt4 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt4.Rows
                    mOcrCode4 = row("queryString")
                Next
                mOcrCode4 = Replace(mOcrCode4, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode4 = Replace(mOcrCode4, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode4 = Replace(mOcrCode4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode4 = "''"
            End If
            ' Dimension 5 follows the same pattern, using ocrCode5.
            If mdimensionCode5 = 1 Then
                Dim mdt5 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode5' "
                mdt5 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt5.Rows
                    mOcrCode5 = row("queryString")
                Next
                mOcrCode5 = Replace(mOcrCode5, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode5 = Replace(mOcrCode5, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode5 = Replace(mOcrCode5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode5 = "''"
            End If


            '------------------------------------------------------------------
            lsSQL = "Insert Into apinvoicel ( transno, " _
                & " brcode, " _
                & " usercd, " _
                & " serno, " _
                & " itemcd, " _
                & " itemnm, " _
                & " unitprice, " _
                & " currencyCode, " _
                & " exchangeRate, " _
                & " qty, " _
                & " lnstatus, " _
                & " wrhse, " _
                & " UoMCode, " _
                & " discount, " _
                & " inventoryUOM, " _
                & " ItemsPerUnit, " _
                & " taxCode, " _
                & " taxAmount, " _
                & " lineTotalLocal, " _
                & " lineCurrency, " _
                & " lineTotalForeign, " _
                & " Wtax, " _
                & " WtaxAmount, " _
                & " vatinc, " _
                & " dtAdded, " _
                & " ocrCode, " _
                & " ocrCode2, " _
                & " ocrCode3, " _
                & " ocrCode4, " _
                & " ocrCode5 " _
                & " ) Values ( " _
                & " '', " _
                & " '" & Session("brcode") & "', " _
                & " '" & Session("usercd") & "', " _
                & " '" & SqlText(Trim(mItemcode)) & "', " _
                & " '" & SqlText(Trim(mItemcode)) & "', " _
                & " '" & SqlText(Trim(mcode)) & "', " _
                & " '" & muprice & "', " _
                & " '" & mListName & "', " _
                & " '" & CDbl(txtExchangeRate.Text) & "', " _
                & " '" & 1 & "', " _
                & " '', " _
                & " '" & mWhse & "', " _
                & " '" & SqlText(Trim(UCase(mpUOM))) & "', " _
                & " '" & mVatAmount & "', " _
                & " '" & SqlText(mInvUOM) & "', " _
                & " '" & mpackagingQty & "', " _
                & " '" & SqlText(mVatGrp) & "', " _
                & " '" & MWTaxAmount & "', " _
                & " '" & mLineTotForeign & "', " _
                & " '" & mLineCurrency & "', " _
                & " '" & mLineTotLocal & "', " _
                & " '" & IIf(mWTaxCode = "", "N", "Y") & "', " _
                & " '" & MWTaxAmnt & "', " _
                & " '" & mVatInc & "', " _
                & " now(), " _
                & " IFNULL((" & mOcrCode & "),''), " _
                & " IFNULL((" & mOcrCode2 & "),''), " _
                & " IFNULL((" & mOcrCode3 & "),''), " _
                & " IFNULL((" & mOcrCode4 & "),''), " _
                & " IFNULL((" & mOcrCode5 & "),'') " _
                & " ) "

            ' The single row has an empty transno, the item code in both serno and itemcd, and qty
            ' 1. Its discount column holds mVatAmount and its taxAmount holds MWTaxAmount. The
            ' lineTotalLocal column receives mLineTotForeign, and lineTotalForeign receives
            ' mLineTotLocal. Wtax is Y only when the vendor has a withholding code.
            mydb.RunSQL(lsSQL, Session("dbName"))
        Else
            '---------------------construct add item for inventory------------------------
            Dim mtbl As DataTable = New DataTable
            ' The inventory branch repeats the Service computation, but here mDBPrice and
            ' mpackagingQty come from the item row. For example, price 12.50 and numinbuy 24 give
            ' an amount of 300. With a tax group at 12 and VatStatus L, MWTaxAmount is 36 and the
            ' line total is 336.
            mVatAmount = 0

            '----------------updated compuatation wtax per line----------------------------------------

            If mWTax > 0 And VatStatus = "L" Then
                If UCase(mwtaxable) = "Y" Then
                    ' This formula takes the rate's share out of an amount that already includes
                    ' it, the same as in the Service branch.
                    MWTaxAmount = ((mDBPrice * mpackagingQty) - mVatAmount) - ((mDBPrice * mpackagingQty) - mVatAmount) / (1 + (mWTax / 100))
                Else
                    ' This formula adds the rate on top of the amount. For example, 300 at rate 12
                    ' gives 36.
                    MWTaxAmount = ((mDBPrice * mpackagingQty) - mVatAmount) * (mWTax / 100)
                End If
            Else
                MWTaxAmount = 0
            End If

            Dim mwtaxdt As DataTable = New DataTable
            ' This is the same latest-effective withholding lookup as for services. If the code is
            ' empty or not found, MWTaxAmnt stays 0.
            lsSQL = "Select Rate, " _
                & "       category, " _
                & "       BaseType FRom withholdingtax Where wtcode = '" & mWTaxCode & "' " _
                & "   and effecDate < now() Order by effecdate desc Limit 1"
            mwtaxdt = mydb.GetSQLQuery(lsSQL, Session("dbName"))
            For Each row As DataRow In mwtaxdt.Rows
                ' The choice of base works as in the Service branch. For example, amount 300,
                ' MWTaxAmount 36 and rate 2 give 6 for N, or 336 × 0.02 = 6.72 otherwise.
                If Trim(row("BaseType")) = "N" Then
                    If UCase(mwtaxable) = "Y" Then
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount) - MWTaxAmount) * (row("rate") / 100)
                    Else
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount)) * (row("rate") / 100)
                    End If
                Else
                    If UCase(mwtaxable) = "Y" Then
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount)) * (row("rate") / 100)
                    Else
                        MWTaxAmnt = (((mDBPrice * (mpackagingQty)) - mVatAmount) + MWTaxAmount) * (row("rate") / 100)
                    End If
                End If


                If Trim(row("category")) = "I" Then
                    MWTaxAmnt = MWTaxAmnt
                Else
                    MWTaxAmnt = MWTaxAmnt
                End If
            Next
            ' Adds the withholding amount when mwtaxable is N: 300 + 36 = 336.
            If UCase(mwtaxable) = "Y" Then
                mLineTotForeign = (mDBPrice * (mpackagingQty)) - mVatAmount
            Else
                mLineTotForeign = (mDBPrice * (mpackagingQty)) - mVatAmount + MWTaxAmount
            End If
            ' This branch has no numeric check of its own on the exchange rate; the only reset is
            ' the one applied to non-PHP currencies above.
            mLineTotLocal = (mLineTotForeign * CDbl(txtExchangeRate.Text))

            Dim mdimensionCode1 As String = ""
            Dim mdimensionCode2 As String = ""
            Dim mdimensionCode3 As String = ""
            Dim mdimensionCode4 As String = ""
            Dim mdimensionCode5 As String = ""
            Dim mOcrCode As String = "''"
            Dim mOcrCode2 As String = "''"
            Dim mOcrCode3 As String = "''"
            Dim mOcrCode4 As String = "''"
            Dim mOcrCode5 As String = "''"


            mDimension = New DataTable
            lsSQL = "Select dimName, " _
                & "      ifnull(dimActive,0) as dimActive, " _
                & "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
            ' The same dimension flags are read again because the Service branch's values are
            ' scoped to that branch.
            mDimension = mydb.GetSQLQuery(lsSQL, Session("dbName"))
            For Each row As DataRow In mDimension.Rows
                Select Case row("dimName")
                    Case "Dimension 1"
                        mdimensionCode1 = row("dimActive")
                    Case "Dimension 2"
                        mdimensionCode2 = row("dimActive")
                    Case "Dimension 3"
                        mdimensionCode3 = row("dimActive")
                    Case "Dimension 4"
                        mdimensionCode4 = row("dimActive")
                    Case "Dimension 5"
                        mdimensionCode5 = row("dimActive")
                End Select
            Next
            ''---------------------------------ocr query start-----------------------------
            If mdimensionCode1 = 1 Then
                ' This block resolves dimension 1's OCR subquery exactly as in the Service branch.
                Dim mdt As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode' "
                mdt = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt.Rows
                    mOcrCode = row("queryString")
                Next
                mOcrCode = Replace(mOcrCode, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode = Replace(mOcrCode, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode = Replace(mOcrCode, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode = "''"
            End If
            If mdimensionCode2 = 1 Then
                ' Dimension 2 uses the qfields entry ocrCode2.
                Dim mdt2 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode2' "
                mdt2 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt2.Rows
                    mOcrCode2 = row("queryString")
                Next
                mOcrCode2 = Replace(mOcrCode2, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode2 = Replace(mOcrCode2, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode2 = Replace(mOcrCode2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode2 = "''"
            End If
            If mdimensionCode3 = 1 Then
                ' Dimension 3 uses the qfields entry ocrCode3.
                Dim mdt3 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode3' "
                mdt3 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt3.Rows
                    mOcrCode3 = row("queryString")
                Next
                mOcrCode3 = Replace(mOcrCode3, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode3 = Replace(mOcrCode3, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode3 = Replace(mOcrCode3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode3 = "''"
            End If
            If mdimensionCode4 = 1 Then
                ' Dimension 4 uses the qfields entry ocrCode4.
                Dim mdt4 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode4' "
                mdt4 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt4.Rows
                    mOcrCode4 = row("queryString")
                Next
                mOcrCode4 = Replace(mOcrCode4, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode4 = Replace(mOcrCode4, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode4 = Replace(mOcrCode4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode4 = "''"
            End If
            If mdimensionCode5 = 1 Then
                ' Dimension 5 uses the qfields entry ocrCode5.
                Dim mdt5 As DataTable = New DataTable
                lsSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 40 & "' " _
                    & "   and fieldName = 'ocrCode5' "
                mdt5 = mydb.GetSQLQuery(lsSQL, Session("dbName"))
                For Each row As DataRow In mdt5.Rows
                    mOcrCode5 = row("queryString")
                Next
                mOcrCode5 = Replace(mOcrCode5, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                mOcrCode5 = Replace(mOcrCode5, "@itemCode", Trim(SqlText(mItemcode)))
                mOcrCode5 = Replace(mOcrCode5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                mOcrCode5 = "''"
            End If

            ' INSERT ... SELECT with UNION ALL writes the purchased item as bomClass FG with its
            ' bomID. It then writes one RM row for each bomrawmaterials row of that bomID. Each
            ' component row takes its qty from the BOM, its unit price and inventory UOM from the
            ' item, zero amounts and Wtax N. Both parts share the currency, warehouse,
            ' VAT-inclusive value and OCR subqueries, so each component gets the codes resolved
            ' for the parent item code.
            lsSQL = "Insert Into apinvoicel ( transno, " _
                & " brcode, " _
                & " usercd, " _
                & " serno, " _
                & " itemcd, " _
                & " itemnm, " _
                & " unitprice, " _
                & " currencyCode, " _
                & " exchangeRate, " _
                & " qty, " _
                & " lnstatus, " _
                & " wrhse, " _
                & " UoMCode, " _
                & " dtAdded, " _
                & " bomID, " _
                & " bomClass, " _
                & " discount, " _
                & " inventoryUOM, " _
                & " ItemsPerUnit, " _
                & " taxCode, " _
                & " taxAmount, " _
                & " lineTotalLocal, " _
                & " lineCurrency, " _
                & " lineTotalForeign, " _
                & " Wtax, " _
                & " WtaxAmount, " _
                & " vatinc, " _
                & " ocrCode, " _
                & " ocrCode2, " _
                & " ocrCode3, " _
                & " ocrCode4, " _
                & " ocrCode5 " _
                & " )     " _
                & " (     " _
                & " SELECT  " _
                & "       '', " _
                & "       '" & Session("brcode") & "', " _
                & "       '" & Session("usercd") & "', " _
                & "       '" & SqlText(Trim(mItemcode)) & "', " _
                & "       '" & SqlText(Trim(mItemcode)) & "', " _
                & "       '" & SqlText(Trim(mcode)) & "', " _
                & "       '" & muprice & "', " _
                & "       '" & mListName & "', " _
                & "       '" & CDbl(txtExchangeRate.Text) & "', " _
                & "       '" & 1 & "', " _
                & "       '', " _
                & "       '" & mWhse & "', " _
                & "       '" & SqlText(Trim(UCase(mpUOM))) & "', " _
                & "       now(), " _
                & "       '" & mBomID & "', " _
                & "       'FG', " _
                & "       '" & mVatAmount & "', " _
                & "       '" & SqlText(mInvUOM) & "', " _
                & "       '" & mpackagingQty & "', " _
                & "       '" & SqlText(mVatGrp) & "', " _
                & "       '" & MWTaxAmount & "', " _
                & "       '" & mLineTotForeign & "', " _
                & "       '" & mLineCurrency & "', " _
                & "       '" & mLineTotLocal & "', " _
                & "       '" & IIf(mWTaxCode = "", "N", "Y") & "', " _
                & "       '" & MWTaxAmnt & "', " _
                & "       '" & mVatInc & "', " _
                & "       IFNULL((" & mOcrCode & "),''), " _
                & "       IFNULL((" & mOcrCode2 & "),''), " _
                & "       IFNULL((" & mOcrCode3 & "),''), " _
                & "       IFNULL((" & mOcrCode4 & "),''), " _
                & "       IFNULL((" & mOcrCode5 & "),'') " _
                & "   ) " _
                & "   UNION ALL " _
                & "   ( " _
                & "     SELECT  " _
                & "       '', " _
                & "       '" & Session("brcode") & "', " _
                & "       '" & Session("usercd") & "', " _
                & "       i.itmcode, " _
                & "       i.itmcode, " _
                & "       i.itmnme, " _
                & "       i.unitprice, " _
                & "       '" & mListName & "', " _
                & "       '" & CDbl(txtExchangeRate.Text) & "', " _
                & "       (" & 1 & " * b.qty) , " _
                & "       '', " _
                & "       '" & mWhse & "', " _
                & "       b.UoM, " _
                & "       now(), " _
                & "       '" & 0 & "', " _
                & "       'RM', " _
                & "       '" & 0 & "', " _
                & "       i.inventoryUOM, " _
                & "       '" & 1 & "', " _
                & "       '" & SqlText(mVatGrp) & "', " _
                & "       0, " _
                & "       0 , " _
                & "       '" & mLineCurrency & "', " _
                & "       0, " _
                & "       'N', " _
                & "       '0', " _
                & "       '" & mVatInc & "', " _
                & "       IFNULL((" & mOcrCode & "),''), " _
                & "       IFNULL((" & mOcrCode2 & "),''), " _
                & "       IFNULL((" & mOcrCode3 & "),''), " _
                & "       IFNULL((" & mOcrCode4 & "),''), " _
                & "       IFNULL((" & mOcrCode5 & "),'') " _
                & "     FROM bomrawmaterials b  " _
                & "     LEFT JOIN Item i on i.itmcode=b.itemcode  " _
                & "     Where b.bomID = '" & mBomID & "'   " _
                & "   ) " _
                & "  "
            ' The parent line and its components are written by one statement, so they are
            ' inserted together or the statement fails as a whole.
            mydb.RunSQL(lsSQL, Session("dbName"))
        End If

    End Sub
End Class
