Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

#Region "Procedures"

    ''' <summary>
    ''' Adds a new line for the given item code to apcreditmemol under the session's transNo, brcode
    ''' and usercd. It reads the vendor's tax group, VAT status, price list and withholding code.
    ''' For non-Service documents it prices the item from the price list. It converts the line total
    ''' by the exchange rate when the currency is not PHP, computes VAT, withholding tax and line
    ''' totals, resolves up to five dimension subqueries and inserts the row. Non-Service items also
    ''' get one RM row per BOM raw material in the same INSERT. btnApplyChanges_Click later
    ''' recomputes these amounts from the grid.
    ''' </summary>
    Sub AddItem(ByVal mItemcode As String)
        Dim strSQL As String = ""
        Dim oCommon As New BasePage
        Dim dtItems As New DataTable

        ' Starts at 1, so a Service line, or an item code with no ITEM row, still carries a
        ' quantity of 1 into the totals and into the ItemsPerUnit column.
        Dim qty As Double = 1
        Dim uom As String = ""
        Dim inventoryUoM As String = ""
        Dim discount As Double = 0.0
        Dim vatCode As String = ""
        Dim wTaxCode As String = ""
        Dim taxRate As Double = 0.0
        Dim vatAmount As Double = 0.0
        ' Never reassigned, so every inserted row gets PHP in its currencyCode column; the
        ' currency picked on the form is stored separately in lineCurrency.
        Dim currencyCode As String = "PHP"
        Dim unitPrice As Double = 0.0
        Dim linetotalLocal As Double = 0.0
        Dim priceList As String = ""
        Dim lineTotForeign As Double = 0.0
        Dim lineTotal As Double = 0.0
        Dim itmnme As String = ""
        Dim itmsgrpcod As String = ""
        Dim isSalesBom As String = ""
        Dim bomID As String = ""
        Dim wTaxcode2 As String = ""
        Dim wTaxAmount As Double = 0.0
        ' Stays "N" unless the vendor's VAT group is VAT03. It switches the VAT, withholding and
        ' line-total formulas below between tax-inclusive and tax-exclusive amounts.
        Dim vatIncluded As String = "N"
        Dim dt As New DataTable

        '''''''''''''''''''''''
        'Get Vat Group
        ''''''''''''''''''''''

        strSQL = "select  ifnull(c.ECVatGroup,'') as ECVatGroup," & _
                    "         ifnull(t.name,'L') as taxName," & _
                    "         ifnull(p.listname,'') as listname," & _
                    "         ifnull(c.VatStatus,'') as VatStatus," & _
                   "         ifnull(c.WtCode,'') as WtCode," & _
                    "         ifnull(t.rate,'0') as rate" & _
                    " From Vendor c Left Join TaxGroup T on c.ECVatGroup = T.code" & _
                    "               Left Join pricelist P on c.listnum=P.listnum" & _
                    " where c.code = '" & SqlText(Trim(txtVendorCode.Text)) & "' "

        ' The LEFT JOINs keep the vendor row even when it has no tax group or price list, with
        ' rate 0 and an empty list name as fallbacks. If the vendor code matches no row, the loop
        ' below does not run and every value keeps its default: no VAT, no price list, no
        ' withholding code.
        dt = oCommon.GetSQLQuery(strSQL, Session("dbName"))
        ' Each row overwrites the same variables, so if more than one row came back the last one
        ' would win.
        For Each r As Object In dt.Rows
            vatCode = r("ECVatGroup")
            taxRate = r("rate")
            ' VatStatus lands in wTaxCode. VAT is computed later only when this equals "L" and the
            ' group rate is above zero.
            wTaxCode = r("VatStatus")
            priceList = r("listname")
            wTaxcode2 = r("wtcode")

            ' The match is case-insensitive through UCase. VAT03 is the only code here that marks
            ' the vendor's prices as VAT-inclusive.
            If UCase(vatCode) = "VAT03" Then vatIncluded = "Y"
        Next


        'Get Item Line Cost
        If cboDocType.SelectedValue = "Service" Then
            ' Service lines skip the item lookup, so unitPrice is 0. The VAT, withholding and
            ' totals computed below therefore all come out as 0 until the grid values are applied.
            unitPrice = 0.0
            uom = ""
            itmnme = ""
            itmsgrpcod = ""
            inventoryUoM = ""
            isSalesBom = "FG"
            ' bomID is a String, so this stores "0", which the Service insert never uses.
            bomID = 0
            qty = 1
            lineTotal = 0.0
        Else
            ' The price comes from prclst for the vendor's price list name and the session branch.
            ' Because of the LEFT JOIN, an item with no price row still comes back with price 0,
            ' and numinsales defaults to 1.
            strSQL = "SELECT ifnull(p.price,0) as price, " & _
                      "       ifnull(i.itmnme,'') as itmnme, " & _
                      "       ifnull(i.salesUOM,'') as salesUOM, " & _
                      "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " & _
                      "       ifnull(i.numinsales,1) as numinsales, " & _
                      "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " & _
                      "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
                      "       ifnull(i.bomID,0) as bomID FROM ITEM i" & _
                      " LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & SqlText(priceList) & "' and p.brcode='" & Session("brcode") & "' " & _
                      "Where i.itmcode = '" & SqlText(mItemcode) & "'"

            ' If the item code matches no ITEM row, the loop is skipped and the line keeps
            ' unitPrice 0, qty 1 and empty names and units.
            dtItems = oCommon.GetSQLQuery(strSQL, Session("dbName"))
            For Each r As Object In dtItems.Rows
                unitPrice = r("price")
                itmnme = r("itmnme")
                uom = r("salesUOM")
                itmsgrpcod = r("itmsgrpcod")
                inventoryUoM = r("inventoryUoM")
                isSalesBom = r("isSalesBom")
                bomID = r("bomID")
                ' qty becomes the item's numinsales factor, and lineTotal is the price times that
                ' factor: price 50 with numinsales 12 gives 600.
                qty = r("numinsales")
                lineTotal = unitPrice * qty
            Next
        End If

        ' For any currency but PHP, a non-numeric or zero exchange rate is written back to the
        ' textbox as "1" before use, so later reads of txtExchangeRate see the corrected value.
        ' lineTotal is then scaled, so 600 at rate 50 becomes 30000. Only lineTotal is converted;
        ' the tax and total formulas below use unitPrice times qty as read.
        If cboCurrency.SelectedValue <> "PHP" Then
            If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
            If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"
            lineTotal = lineTotal * CDbl(txtExchangeRate.Text)
        End If

        ' Clears the unit fields again and forces quantity 1 and zero discount for Service lines,
        ' whatever was set above.
        If cboDocType.SelectedValue = "Service" Then
            uom = ""
            inventoryUoM = ""
            qty = 1
            discount = 0.0

            ' VAT applies only when the vendor's VatStatus is "L" and the rate is positive.
            ' Inclusive prices extract the tax already inside the amount: 112 at 12% gives 112 -
            ' 112/1.12 = 12. Exclusive prices add it on top: 100 at 12% gives 12.
            If taxRate > 0 And wTaxCode = "L" Then
                If UCase(vatIncluded) = "Y" Then
                    vatAmount = ((unitPrice * qty) - discount) - ((unitPrice * qty) - discount) / ((taxRate / 100) + 1)
                Else
                    vatAmount = ((unitPrice * qty) - discount) * (taxRate / 100)
                End If
            Else
                vatAmount = 0.0
            End If

            ' Makes sure the exchange-rate conversions further down in this branch get a number,
            ' even when the currency is PHP and the earlier reset was skipped.
            If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = 1

            ''''''''
            'get withholding tax rate 
            ''''''''
            Dim dtTaxRate As New DataTable
            ' Picks the single most recent withholding rate whose effective date is before now for
            ' the vendor's WtCode. When no row qualifies, the loop does not run and wTaxAmount
            ' stays 0.
            strSQL = "Select Rate," & _
                    "        category," & _
                    "        BaseType FRom withholdingtax Where wtcode = '" & wTaxcode2 & "'" & _
                    "    and effecDate < now() Order by effecdate desc Limit 1"

            dtTaxRate = oCommon.GetSQLQuery(strSQL, Session("dbName"))
            For Each r As Object In dtTaxRate.Rows
                ' BaseType "N" takes the base net of VAT; any other type includes VAT. At 2% on a
                ' 112 inclusive price with VAT 12, N gives (112 - 12) x 0.02 = 2, otherwise 112 x
                ' 0.02 = 2.24. On an exclusive 100 with VAT 12, N gives 2, otherwise (100 + 12) x
                ' 0.02 = 2.24.
                If Trim(r("BaseType")) = "N" Then
                    If UCase(vatIncluded) = "Y" Then
                        wTaxAmount = ((unitPrice * qty) - discount - vatAmount) * (CDbl(r("rate")) / 100)
                    Else
                        wTaxAmount = ((unitPrice * qty) - discount) * (CDbl(r("rate")) / 100)
                    End If
                Else
                    If UCase(vatIncluded) = "Y" Then
                        wTaxAmount = ((unitPrice * qty) - discount) * (CDbl(r("rate")) / 100)
                    Else
                        wTaxAmount = (((unitPrice * qty) - discount) + vatAmount) * (CDbl(r("rate")) / 100)
                    End If
                End If

                If Trim(r("category")) = "I" Then
                    wTaxAmount = wTaxAmount
                Else
                    wTaxAmount = wTaxAmount
                End If
            Next

            ' Inclusive amounts already contain VAT, so only exclusive ones add it. A 112
            ' inclusive amount stays 112, and 100 plus 12 VAT also gives 112.
            If UCase(vatIncluded) = "Y" Then
                lineTotForeign = (unitPrice * qty) - discount
            Else
                lineTotForeign = (unitPrice * qty) - discount + vatAmount
            End If

            ' Multiplies the line total by the exchange rate, e.g. 112 x 50 = 5600.
            linetotalLocal = lineTotForeign * CDbl(txtExchangeRate.Text)

            ' Each holds the dimActive value of one dimension. Only rows named exactly "Dimension
            ' 1" to "Dimension 5" are picked up, and any other dimName is ignored.
            Dim xOcrCode As String = ""
            Dim xOcrCode2 As String = ""
            Dim xOcrCode3 As String = ""
            Dim xOcrCode4 As String = ""
            Dim xOcrCode5 As String = ""

            ' The defaults are the SQL literal '' so that, for an inactive dimension, IFNULL(('')
            ' ,'') in the insert yields an empty string.
            Dim ocrCd As String = "''"
            Dim ocrCd2 As String = "''"
            Dim ocrCd3 As String = "''"
            Dim ocrCd4 As String = "''"
            Dim ocrCd5 As String = "''"

            Dim dtDim As New DataTable
            strSQL = "Select dimName," & _
                     "       ifnull(dimActive,0) as dimActive," & _
                     "       ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
            dtDim = oCommon.GetSQLQuery(strSQL, Session("dbName"))
            For Each r As Object In dtDim.Rows
                Select Case r("dimName")
                    Case "Dimension 1"
                        xOcrCode = r("dimActive")
                    Case "Dimension 2"
                        xOcrCode2 = r("dimActive")
                    Case "Dimension 3"
                        xOcrCode3 = r("dimActive")
                    Case "Dimension 4"
                        xOcrCode4 = r("dimActive")
                    Case "Dimension 5"
                        xOcrCode5 = r("dimActive")
                End Select
            Next

            ' For an active dimension, the query text stored in qfields for fieldName ocrCode
            ' (active rows, module 23) is fetched. If several rows match, the last one is used. If
            ' none match, ocrCd keeps the '' literal.
            If xOcrCode = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd = r("queryString")
                Next
                ' The three placeholders are replaced with the escaped vendor code, item code and
                ' session user. The text is then embedded inside IFNULL((...),'') in the insert,
                ' where it acts as a scalar subquery whose NULL result becomes an empty string.
                ocrCd = Replace(ocrCd, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd = Replace(ocrCd, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd = Replace(ocrCd, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd = "''"
            End If

            ' Dimensions 2 to 5 follow the same fetch-and-substitute pattern, using fieldName
            ' ocrCode2 through ocrCode5 and falling back to the '' literal when inactive.
            If xOcrCode2 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode2' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd2 = r("queryString")
                Next
                ocrCd2 = Replace(ocrCd2, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd2 = Replace(ocrCd2, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd2 = Replace(ocrCd2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd2 = "''"
            End If

            If xOcrCode3 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode3' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd3 = r("queryString")
                Next
                ocrCd3 = Replace(ocrCd3, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd3 = Replace(ocrCd3, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd3 = Replace(ocrCd3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd3 = "''"
            End If

            If xOcrCode4 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode4' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd4 = r("queryString")
                Next
                ocrCd4 = Replace(ocrCd4, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd4 = Replace(ocrCd4, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd4 = Replace(ocrCd4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd4 = "''"
            End If

            If xOcrCode5 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode5' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd5 = r("queryString")
                Next
                ocrCd5 = Replace(ocrCd5, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd5 = Replace(ocrCd5, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd5 = Replace(ocrCd5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd5 = "''"
            End If

            ' Service lines insert exactly one row with no bomID or bomClass. serno and itemcd
            ' both receive the item code, and the unitprice column receives lineTotal. The qty
            ' column is always 1, while qty goes to ItemsPerUnit. Wtax is "Y" only when the vendor
            ' has a withholding code. vatinc comes from the form default, not from vatIncluded.
            strSQL = "Insert Into apcreditmemol (" & _
                    " transno, " & _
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
                    " ocrCode3, " & _
                    " ocrCode4, " & _
                    " ocrCode5 " & _
                    " ) Values (  " & _
                    "  '" & Session("transNo") & "', " & _
                    "  '" & Session("brcode") & "', " & _
                    "  '" & Session("usercd") & "', " & _
                    "  '" & SqlText(Trim(mItemcode)) & "', " & _
                    "  '" & SqlText(Trim(mItemcode)) & "', " & _
                    "  '" & SqlText(Trim(itmnme)) & "', " & _
                    "  '" & lineTotal & "', " & _
                    "  '" & currencyCode & "', " & _
                    "  '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "  '" & 1 & "', " & _
                    "  '', " & _
                    "  '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                    "  '" & Trim(UCase(uom)) & "', " & _
                    "  '" & discount & "', " & _
                    "  '" & inventoryUoM & "', " & _
                    "  '" & qty & "', " & _
                    "  '" & vatCode & "', " & _
                    "  '" & vatAmount & "', " & _
                    "  '" & lineTotForeign & "', " & _
                    "  '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                    "  '" & linetotalLocal & "', " & _
                    "  '" & IIf(wTaxcode2 = "", "N", "Y") & "', " & _
                    "  '" & wTaxAmount & "', " & _
                    "  '" & SqlText(cboDefVatInc.SelectedValue) & "', " & _
                    "   now(), " & _
                    "  IFNULL((" & ocrCd & "),'')," & _
                    "  IFNULL((" & ocrCd2 & "),'')," & _
                    "  IFNULL((" & ocrCd3 & "),'')," & _
                    "  IFNULL((" & ocrCd4 & "),'')," & _
                    "  IFNULL((" & ocrCd5 & "),'') " & _
                    " ) "
            ' Executes the single-row insert against the session's database.
            oCommon.RunSQL(strSQL, Session("dbName"))
        Else
            Dim dtWtax As New DataTable

            ' Discount is fixed at 0 for new non-Service lines. The formulas below use the
            ' price-list unitPrice times numinsales: price 50, qty 12 and 12% exclusive give a
            ' base of 600, VAT 72 and lineTotForeign 672.
            discount = 0.0
            If taxRate > 0 And wTaxCode = "L" Then
                If UCase(vatIncluded) = "Y" Then
                    vatAmount = ((unitPrice * qty) - discount) - ((unitPrice * qty) - discount) / ((taxRate / 100) + 1)
                Else
                    vatAmount = ((unitPrice * qty) - discount) * (taxRate / 100)
                End If
            Else
                vatAmount = 0.0
            End If

            ''''''''
            'get withholding tax rate 
            ''''''''
            Dim dtTaxRate As New DataTable
            strSQL = "Select Rate," & _
                    "        category," & _
                    "        BaseType FRom withholdingtax Where wtcode = '" & wTaxcode2 & "'" & _
                    "    and effecDate < now() Order by effecdate desc Limit 1"

            dtTaxRate = oCommon.GetSQLQuery(strSQL, Session("dbName"))
            For Each r As Object In dtTaxRate.Rows
                If Trim(r("BaseType")) = "N" Then
                    If UCase(vatIncluded) = "Y" Then
                        wTaxAmount = ((unitPrice * qty) - discount - vatAmount) * (CDbl(r("rate")) / 100)
                    Else
                        wTaxAmount = ((unitPrice * qty) - discount) * (CDbl(r("rate")) / 100)
                    End If
                Else
                    If UCase(vatIncluded) = "Y" Then
                        wTaxAmount = ((unitPrice * qty) - discount) * (CDbl(r("rate")) / 100)
                    Else
                        wTaxAmount = (((unitPrice * qty) - discount) + vatAmount) * (CDbl(r("rate")) / 100)
                    End If
                End If

                If Trim(r("category")) = "I" Then
                    wTaxAmount = wTaxAmount
                Else
                    wTaxAmount = wTaxAmount
                End If
            Next

            If UCase(vatIncluded) = "Y" Then
                lineTotForeign = (unitPrice * qty) - discount
            Else
                lineTotForeign = (unitPrice * qty) - discount + vatAmount
            End If

            linetotalLocal = lineTotForeign * CDbl(txtExchangeRate.Text)

            ' The dimension lookup repeats here exactly as in the Service branch, so both kinds of
            ' insert carry the same ocrCode subqueries.
            Dim xOcrCode As String = ""
            Dim xOcrCode2 As String = ""
            Dim xOcrCode3 As String = ""
            Dim xOcrCode4 As String = ""
            Dim xOcrCode5 As String = ""

            Dim ocrCd As String = "''"
            Dim ocrCd2 As String = "''"
            Dim ocrCd3 As String = "''"
            Dim ocrCd4 As String = "''"
            Dim ocrCd5 As String = "''"

            Dim dtDim As New DataTable
            strSQL = "Select dimName," & _
                     "       ifnull(dimActive,0) as dimActive," & _
                     "       ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
            dtDim = oCommon.GetSQLQuery(strSQL, Session("dbName"))
            For Each r As Object In dtDim.Rows
                Select Case r("dimName")
                    Case "Dimension 1"
                        xOcrCode = r("dimActive")
                    Case "Dimension 2"
                        xOcrCode2 = r("dimActive")
                    Case "Dimension 3"
                        xOcrCode3 = r("dimActive")
                    Case "Dimension 4"
                        xOcrCode4 = r("dimActive")
                    Case "Dimension 5"
                        xOcrCode5 = r("dimActive")
                End Select
            Next

            If xOcrCode = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd = r("queryString")
                Next
                ocrCd = Replace(ocrCd, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd = Replace(ocrCd, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd = Replace(ocrCd, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd = "''"
            End If

            If xOcrCode2 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode2' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd2 = r("queryString")
                Next
                ocrCd2 = Replace(ocrCd2, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd2 = Replace(ocrCd2, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd2 = Replace(ocrCd2, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd2 = "''"
            End If

            If xOcrCode3 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode3' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd3 = r("queryString")
                Next
                ocrCd3 = Replace(ocrCd3, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd3 = Replace(ocrCd3, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd3 = Replace(ocrCd3, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd3 = "''"
            End If

            If xOcrCode4 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode4' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd4 = r("queryString")
                Next
                ocrCd4 = Replace(ocrCd4, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd4 = Replace(ocrCd4, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd4 = Replace(ocrCd4, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd4 = "''"
            End If

            If xOcrCode5 = 1 Then
                Dim ocrRow As DataTable = New DataTable
                strSQL = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 23 & "'" & _
                         "   and fieldName = 'ocrCode5' "
                ocrRow = oCommon.GetSQLQuery(strSQL, Session("dbName"))
                For Each r As Object In ocrRow.Rows
                    ocrCd5 = r("queryString")
                Next
                ocrCd5 = Replace(ocrCd5, "@vendorCode", Trim(SqlText(txtVendorCode.Text)))
                ocrCd5 = Replace(ocrCd5, "@itemCode", Trim(SqlText(mItemcode)))
                ocrCd5 = Replace(ocrCd5, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCd5 = "''"
            End If

            ' One INSERT ... SELECT writes the item's own row with its bomID and bomClass 'FG'.
            ' UNION ALL then adds one 'RM' row for each bomrawmaterials row with the same bomID.
            ' RM rows take name, price and inventory UoM from Item, the UoM from the BOM, and a
            ' qty of 1 x the BOM quantity. Their discount, tax, totals and withholding are 0 or
            ' 'N', and they reuse the parent's dimension subqueries. A BOM with two materials
            ' yields three rows; with no matching materials only the FG row is added.
            strSQL = "Insert Into apcreditmemol (" & _
                    " transno, " & _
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
                    " ocrCode3, " & _
                    " ocrCode4, " & _
                    " ocrCode5 " & _
                    " ) " & _
                    " ( " & _
                    "   SELECT " & _
                    "       '" & Session("transNo") & "', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       '" & SqlText(Trim(mItemcode)) & "', " & _
                    "       '" & SqlText(Trim(mItemcode)) & "', " & _
                    "       '" & SqlText(Trim(itmnme)) & "', " & _
                    "       '" & lineTotal & "', " & _
                    "       '" & currencyCode & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & 1 & "', " & _
                    "       '', " & _
                    "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                    "       '" & Trim(UCase(uom)) & "', " & _
                    "       now(), " & _
                    "       '" & bomID & "', " & _
                    "       'FG', " & _
                    "       '" & discount & "', " & _
                    "       '" & inventoryUoM & "', " & _
                    "       '" & qty & "', " & _
                    "       '" & vatCode & "', " & _
                    "       '" & vatAmount & "', " & _
                    "       '" & lineTotForeign & "', " & _
                    "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                    "       '" & linetotalLocal & "', " & _
                    "       '" & IIf(wTaxcode2 = "", "N", "Y") & "', " & _
                    "       '" & wTaxAmount & "', " & _
                    "       '" & SqlText(cboDefVatInc.SelectedValue) & "', " & _
                    "       IFNULL((" & ocrCd & "),''), " & _
                    "       IFNULL((" & ocrCd2 & "),''), " & _
                    "       IFNULL((" & ocrCd3 & "),''), " & _
                    "       IFNULL((" & ocrCd4 & "),''), " & _
                    "       IFNULL((" & ocrCd5 & "),'') " & _
                    "   ) " & _
                    "   UNION ALL " & _
                    "   ( " & _
                    "     SELECT  " & _
                    "       '" & Session("transNo") & "', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       i.itmcode, " & _
                    "       i.itmcode, " & _
                    "       i.itmnme, " & _
                    "       i.unitprice, " & _
                    "       '" & currencyCode & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       (" & 1 & " * b.qty) , " & _
                    "       '', " & _
                    "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                    "       b.UoM, " & _
                    "       now(), " & _
                    "       '" & bomID & "', " & _
                    "       'RM', " & _
                    "       '" & 0 & "', " & _
                    "       i.inventoryUOM, " & _
                    "       '" & 1 & "', " & _
                    "       '" & vatCode & "', " & _
                    "       0, " & _
                    "       0 , " & _
                    "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                    "       0, " & _
                    "       'N', " & _
                    "       '0', " & _
                    "       '" & SqlText(cboDefVatInc.SelectedValue) & "', " & _
                    "       IFNULL((" & ocrCd & "),''), " & _
                    "       IFNULL((" & ocrCd2 & "),''), " & _
                    "       IFNULL((" & ocrCd3 & "),''), " & _
                    "       IFNULL((" & ocrCd4 & "),''), " & _
                    "       IFNULL((" & ocrCd5 & "),'') " & _
                    "     FROM bomrawmaterials b  " & _
                    "     LEFT JOIN Item i on i.itmcode=b.itemcode  " & _
                    "     Where b.bomID = '" & bomID & "'   " & _
                    "   ) " & _
                    "  "

            ' The FG row and all its RM rows are written by this one statement.
            oCommon.RunSQL(strSQL, Session("dbName"))
        End If
    End Sub

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal by doubling backslashes and then single
    ''' quotes, so O'Neil\A becomes O''Neil\\A.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

#End Region

End Class
