Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports System.Net.Mail

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

#Region "Function"


    ''' <summary>
    ''' Adds a line to purchaseorderl under the transaction number in txtTransNo. A service line is
    ''' a single zero-priced row. A stock item is a priced parent row, plus one row per
    ''' bill-of-materials component when the item has a BOM. Tax and totals come from the vendor in
    ''' txtVendorCode and the item's price-list entry. The currency, exchange-rate and VAT-inclusive
    ''' controls also feed in. Nothing is returned: the effect is the rows written by the final
    ''' RunSQL call.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim strSQL As String = ""
        ' Every query and the final insert go through BP, each with Session("dbName") passed
        ' alongside the SQL text.
        Dim BP As New BasePage

        'item pricelist
        Dim dt As New DataTable
        ' Stays 1 unless an item row supplies numinsales. So when no item row is found, the price
        ' and totals are for one unit.
        Dim itemnum As Double = 1
        Dim uomcode As String = ""
        Dim inventoryUOM As String = ""
        Dim dis As Double = 0
        Dim disAmount As Double = 0
        Dim taxCode As String = ""
        Dim vatstatus As String = ""
        Dim taxrate As Double = 0
        Dim taxAmount As Double = 0
        ' Never reassigned, so the currencyCode column of every inserted row, parent or component,
        ' gets "PHP". The currency picked in cboCurrency is written to lineCurrency instead.
        Dim currencyCode As String = "PHP"
        Dim lineTotalLocal As Double = 0
        Dim lineTotalForeign As Double = 0
        Dim listname As String = ""
        Dim itemPrice As Double = 0
        Dim unitPrice As Double = 0
        Dim itemName As String = ""
        Dim itmsGrpCode As String = ""
        Dim bomClass As String = ""
        Dim bomID As String = ""
        ' Read once here, so the tax split and the line totals follow the VAT-inclusive choice at
        ' the moment the item is added. The vatInc column in the inserts reads the control again.
        Dim vatInc As String = cboDefVatInc.SelectedValue
        Dim WarrntTmpl As String = ""

        'vat
        Dim dtVat As New DataTable
        ' Fetches the vendor's tax group code, that group's rate, the vendor's VAT status and the
        ' name of its price list. The left joins keep the vendor row when it has no tax group or
        ' price list. The ifnull defaults then give rate 0 and an empty list name.
        strSQL = "select  ifnull(c.ECVatGroup,'') as ECVatGroup, " &
                 "         ifnull(t.name,'L') as taxName, " &
                 "         ifnull(p.listname,'') as listname, " &
                 "         ifnull(c.VatStatus,'') as VatStatus, " &
                 "         ifnull(t.rate,'0') as rate " &
                 "From Vendor c " &
                 "Left Join TaxGroup T on c.ECVatGroup = T.code " &
                 "Left Join pricelist P on c.listnum=P.listnum " &
                 "where c.code = '" & SqlText(Trim(txtVendorCode.Text)) & "' "

        ' When the trimmed code matches no vendor, no row comes back. taxCode, taxrate, vatstatus
        ' and listname then keep their empty or zero defaults, which turns tax off.
        dtVat = BP.GetSQLQuery(strSQL, Session("dbName"))
        ' If several rows come back, the last one sets the values.
        For Each row As DataRow In dtVat.Rows
            taxCode = row.Item("ECVatGroup")
            ' taxrate is a percentage: a rate of 12 is later divided by 100 to give 0.12.
            taxrate = row.Item("rate")
            vatstatus = row.Item("VatStatus")
            listname = row.Item("listname")
        Next
        'end


        'get price
        If cboDocType.SelectedValue = "Service" Then
            ' Service lines take no price, name, unit or group from the item table. bomID becomes
            ' the text "0" through its string variable.
            unitPrice = 0
            itemName = ""
            uomcode = ""
            itmsGrpCode = ""
            inventoryUOM = ""
            bomClass = "FG"
            bomID = 0
            itemnum = 1
            itemPrice = 0
        Else
            ' Joins the item to its price for the vendor's list name and the session branch. The
            ' left join keeps an active item that has no matching price, and ifnull then gives
            ' price 0 and numinsales 1. An inactive or unknown code returns no row, so all
            ' defaults declared above stay in place.
            strSQL = "SELECT ifnull(p.price,0) as price, " &
                     "       ifnull(i.itmnme,'') as itmnme, " &
                     "       ifnull(i.salesUOM,'') as salesUOM, " &
                     "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " &
                     "       ifnull(i.numinsales,1) as numinsales, " &
                     "       ifnull(i.itmsgrpcod,'') as itmsgrpcod, " &
                     "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                     "       ifnull(i.bomID,0) as bomID, " &
                     "       ifnull(i.WarrntTmpl,'') as WarrntTmpl " &
                     "FROM ITEM i " &
                     "LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & SqlText(listname) & "' and p.brcode='" & Session("brcode") & "' " &
                     "Where i.itmcode = '" & SqlText(mItemcode) & "' and i.isactive=1 "

            dt = BP.GetSQLQuery(strSQL, Session("dbName"))

            ' The last row, if several, wins. itemPrice is the list price times numinsales: a
            ' price of 50 with numinsales 12 gives 600.
            For Each row As DataRow In dt.Rows
                unitPrice = row.Item("price")
                itemName = row.Item("itmnme")
                ' The sales unit is later written upper-cased and trimmed to UoMCode. The
                ' inventory unit is written as it is to inventoryUOM.
                uomcode = row.Item("salesUOM")
                itmsGrpCode = row.Item("itmsgrpcod")
                inventoryUOM = row.Item("inventoryUoM")
                ' bomClass receives the isSalesBom value here. The item-path insert writes the
                ' literal 'FG' in its place.
                bomClass = row.Item("isSalesBom")
                bomID = row.Item("bomID")
                ' numinsales multiplies the list price and is also stored as ItemsPerUnit on the
                ' parent line.
                itemnum = row.Item("numinsales")
                WarrntTmpl = row.Item("WarrntTmpl")

                'price
                itemPrice = unitPrice * itemnum

            Next
        End If

        ' For any currency other than PHP, the price is converted by the exchange rate: 600 at
        ' rate 56 becomes 33600. For PHP the text box is not checked here, so it must already hold
        ' a number for the CDbl calls further down.
        If cboCurrency.SelectedValue <> "PHP" Then
            If IsNumeric(txtExchangeRate.Text) = False Then txtExchangeRate.Text = "1"
            ' A zero rate would zero every converted price, so it is replaced by 1 just like
            ' non-numeric text.
            If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"
            itemPrice = itemPrice * CDbl(txtExchangeRate.Text)
        End If


        ' Service path. The unit fields are cleared again and the discount is fixed at 0. Because
        ' unitPrice is still 0 from above, the tax and both line totals computed next come out as
        ' 0.
        If cboDocType.SelectedValue = "Service" Then
            uomcode = ""
            inventoryUOM = ""
            itemnum = 1
            dis = 0

            'vat
            If taxrate > 0 And vatstatus = "L" Then
                ' Tax applies only when the vendor's rate is positive and its VAT status is "L".
                ' "Y" treats the base as already holding the tax; any other value adds tax on top.
                If UCase(vatInc) = "Y" Then
                    taxAmount = (unitPrice * itemnum - dis) - ((unitPrice * itemnum - dis) / (1 + taxrate / 100))
                Else
                    taxAmount = (unitPrice * itemnum - dis) * (taxrate / 100)
                End If
            Else
                taxAmount = 0
            End If

            ' An inclusive line total is the base itself, since the tax is already inside it.
            ' Otherwise the tax is added to the base.
            If UCase(vatInc) = "Y" Then
                lineTotalLocal = unitPrice * itemnum - dis
            Else
                lineTotalLocal = unitPrice * itemnum - dis + taxAmount
            End If
            ' The foreign total is the local total times the rate in the text box. With the rate
            ' at 1, both totals are equal.
            lineTotalForeign = lineTotalLocal * CDbl(txtExchangeRate.Text)

            ' Each holds the dimActive value of the dimension row with the matching name. Each
            ' stays empty when no row carries that name.
            Dim dim1Code As String = ""
            Dim dim2Code As String = ""
            Dim dim3Code As String = ""
            Dim dim4Code As String = ""
            Dim dim5Code As String = ""

            'item dimension
            Dim ocrCode1Value As String = "''"
            Dim ocrCode2Value As String = "''"
            Dim ocrCode3Value As String = "''"
            Dim ocrCode4Value As String = "''"
            Dim ocrCode5Value As String = "''"

            Dim dtDim As New DataTable
            ' Reads every dimension row ordered by dimcode. Only dimName values "Dimension 1" to
            ' "Dimension 5" are used, and a repeated name keeps the value of its last row.
            strSQL = "Select dimName, " &
                     "      ifnull(dimActive,0) as dimActive, " &
                     "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "


            dtDim = BP.GetSQLQuery(strSQL, Session("dbName"))
            For Each row As DataRow In dtDim.Rows
                Select Case row.Item("dimName")
                    Case "Dimension 1"
                        ' dimActive arrives as 0 when null, so only a stored value of 1 switches
                        ' the dimension on below.
                        dim1Code = row.Item("dimActive")

                    Case "Dimension 2"
                        dim2Code = row.Item("dimActive")

                    Case "Dimension 3"
                        dim3Code = row.Item("dimActive")

                    Case "Dimension 4"
                        dim4Code = row.Item("dimActive")

                    Case "Dimension 5"
                        dim5Code = row.Item("dimActive")
                End Select
            Next

            'dim 1
            If dim1Code = 1 Then
                ' An active dimension takes its value from the active qfields queryString for
                ' module 23 and field ocrCode. That text is a SQL expression pasted into the
                ' insert inside IFNULL((...),''). It must therefore yield at most one value, and a
                ' NULL result is stored as an empty string.
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                ' With several matching rows the last queryString is used. With none, the value
                ' stays '' and the column is stored empty.
                For Each row As DataRow In dtDim1.Rows
                    ocrCode1Value = row.Item("queryString")
                Next

                ' The placeholders @vendorCode, @itemCode and @usercd become the trimmed vendor
                ' code, the item code and the session user code. This lets the stored expression
                ' look up a value for the current vendor, item and user.
                ocrCode1Value = Replace(ocrCode1Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode1Value = Replace(ocrCode1Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode1Value = Replace(ocrCode1Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))

            Else
                ocrCode1Value = "''"
            End If

            'dim2
            If dim2Code = 1 Then
                ' Same lookup as dimension 1, keyed by fieldName ocrCode2. Dimensions 3 to 5
                ' repeat it with ocrCode3, ocrCode4 and ocrCode5.
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode2' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode2Value = row.Item("queryString")
                Next

                ocrCode2Value = Replace(ocrCode2Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode2Value = Replace(ocrCode2Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode2Value = Replace(ocrCode2Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))

            Else
                ocrCode2Value = "''"
            End If

            'dim3
            If dim3Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode3' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode3Value = row.Item("queryString")
                Next

                ocrCode3Value = Replace(ocrCode3Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode3Value = Replace(ocrCode3Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode3Value = Replace(ocrCode3Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))

            Else
                ocrCode3Value = "''"
            End If

            'dim4
            If dim4Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode4' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode4Value = row.Item("queryString")
                Next

                ocrCode4Value = Replace(ocrCode4Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode4Value = Replace(ocrCode4Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode4Value = Replace(ocrCode4Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCode4Value = "''"
            End If

            'dim5
            If dim5Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode5' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode5Value = row.Item("queryString")
                Next

                ocrCode5Value = Replace(ocrCode5Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode5Value = Replace(ocrCode5Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode5Value = Replace(ocrCode5Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCode5Value = "''"
            End If
            'end

            strSQL = "INSERT INTO purchaseorderl(transno, " &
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
                                                " ) Values " &
                                                "(  '" & SqlText(Trim(txtTransNo.Text)) & "', " &
                                                " '" & Session("brcode") & "', " &
                                                " '" & Session("usercd") & "', " &
                                                " '" & SqlText(Trim(mItemcode)) & "', " &
                                                " '" & SqlText(Trim(mItemcode)) & "', " &
                                                " '" & SqlText(Trim(itemName)) & "', " &
                                                " '" & itemPrice & "', " &
                                                " '" & currencyCode & "', " &
                                                " '" & CDbl(txtExchangeRate.Text) & "', " &
                                                " '" & 1.0 & "', " &
                                                " '', " &
                                                " '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " &
                                                " '" & Trim(UCase(uomcode)) & "', " &
                                                " '" & dis & "', " &
                                                " '" & disAmount & "', " &
                                                " '" & inventoryUOM & "', " &
                                                " '" & itemnum & "', " &
                                                " '" & taxCode & "', " &
                                                " '" & taxAmount & "', " &
                                                " '" & lineTotalLocal & "', " &
                                                " '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " &
                                                " '" & lineTotalForeign & "', " &
                                                " '" & Replace(cboDefVatInc.SelectedValue, "'", "''") & "', " &
                                                " '" & WarrntTmpl & "', " &
                                                " now(), " &
                                                " IFNULL((" & ocrCode1Value & "),''), " &
                                                " IFNULL((" & ocrCode2Value & "),''), " &
                                                " IFNULL((" & ocrCode3Value & "),''), " &
                                                " IFNULL((" & ocrCode4Value & "),''), " &
                                                " IFNULL((" & ocrCode5Value & "),'') " &
                                                " ) "

            ' Writes one line with quantity 1 and an empty line status. serno and itemcd both get
            ' the item code, and unitprice gets the converted itemPrice. The literal 1.0 is
            ' concatenated as the text 1, and each ocrCode column gets its dimension expression's
            ' result.
            BP.RunSQL(strSQL, Session("dbName"))
        Else
            Dim dtBom As New DataTable
            ' Item path. The discount is fixed at 0 here too, so the base for tax and totals is
            ' unitPrice times numinsales.
            dis = 0

            'vat
            If taxrate > 0 And vatstatus = "L" Then
                ' Worked example at a 12 percent rate. An inclusive base of 112 gives 112 -
                ' 112/1.12 = 12. A non-inclusive base of 600 gives 600 × 0.12 = 72.
                If UCase(vatInc) = "Y" Then
                    taxAmount = (unitPrice * itemnum - dis) - ((unitPrice * itemnum - dis) / (1 + taxrate / 100))
                Else
                    taxAmount = (unitPrice * itemnum - dis) * (taxrate / 100)
                End If
            Else
                taxAmount = 0
            End If

            ' Tax and totals use the price before any exchange-rate conversion, while the
            ' unitprice column gets itemPrice after it. Take price 50, numinsales 12, rate 56, 12
            ' percent tax, not inclusive. unitprice is 33600, lineTotalLocal is 600 + 72 = 672,
            ' and lineTotalForeign is 672 × 56 = 37632.
            If UCase(vatInc) = "Y" Then
                lineTotalLocal = unitPrice * itemnum - dis
            Else
                lineTotalLocal = unitPrice * itemnum - dis + taxAmount
            End If
            lineTotalForeign = lineTotalLocal * CDbl(txtExchangeRate.Text)

            Dim dim1Code As String = ""
            Dim dim2Code As String = ""
            Dim dim3Code As String = ""
            Dim dim4Code As String = ""
            Dim dim5Code As String = ""

            'item dimension
            Dim ocrCode1Value As String = "''"
            Dim ocrCode2Value As String = "''"
            Dim ocrCode3Value As String = "''"
            Dim ocrCode4Value As String = "''"
            Dim ocrCode5Value As String = "''"

            ' Repeats the dimension lookup of the service path. Each expression is built once with
            ' the parent item code and then reused unchanged for every component row.
            Dim dtDim As New DataTable
            strSQL = "Select dimName, " &
                     "      ifnull(dimActive,0) as dimActive, " &
                     "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "


            dtDim = BP.GetSQLQuery(strSQL, Session("dbName"))
            For Each row As DataRow In dtDim.Rows
                Select Case row.Item("dimName")
                    Case "Dimension 1"
                        dim1Code = row.Item("dimActive")

                    Case "Dimension 2"
                        dim2Code = row.Item("dimActive")

                    Case "Dimension 3"
                        dim3Code = row.Item("dimActive")

                    Case "Dimension 4"
                        dim4Code = row.Item("dimActive")

                    Case "Dimension 5"
                        dim5Code = row.Item("dimActive")
                End Select
            Next

            'dim 1
            If dim1Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode1Value = row.Item("queryString")
                Next

                ' The vendor code substituted here is whatever txtVendorCode holds when the item
                ' is added.
                ocrCode1Value = Replace(ocrCode1Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode1Value = Replace(ocrCode1Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode1Value = Replace(ocrCode1Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))

            Else
                ocrCode1Value = "''"
            End If

            'dim2
            If dim2Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode2' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode2Value = row.Item("queryString")
                Next

                ocrCode2Value = Replace(ocrCode2Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode2Value = Replace(ocrCode2Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode2Value = Replace(ocrCode2Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))

            Else
                ocrCode2Value = "''"
            End If

            'dim3
            If dim3Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode3' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode3Value = row.Item("queryString")
                Next

                ocrCode3Value = Replace(ocrCode3Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode3Value = Replace(ocrCode3Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode3Value = Replace(ocrCode3Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))

            Else
                ocrCode3Value = "''"
            End If

            'dim4
            If dim4Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode4' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode4Value = row.Item("queryString")
                Next

                ocrCode4Value = Replace(ocrCode4Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode4Value = Replace(ocrCode4Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode4Value = Replace(ocrCode4Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCode4Value = "''"
            End If

            'dim5
            If dim5Code = 1 Then
                Dim dtDim1 As New DataTable
                strSQL = "SELECT queryString From qfields " &
                         "Where isActive=1 and moduleID = '" & 23 & "' " &
                         "   and fieldName = 'ocrCode5' "

                dtDim1 = BP.GetSQLQuery(strSQL, Session("dbName"))
                For Each row As DataRow In dtDim1.Rows
                    ocrCode5Value = row.Item("queryString")
                Next

                ocrCode5Value = Replace(ocrCode5Value, "@vendorCode", SqlText(Trim(txtVendorCode.Text)))
                ocrCode5Value = Replace(ocrCode5Value, "@itemCode", SqlText(Trim(mItemcode)))
                ocrCode5Value = Replace(ocrCode5Value, "@usercd", Trim(Replace(Session("usercd"), "'", "''")))
            Else
                ocrCode5Value = "''"
            End If
            'end

            strSQL = "Insert Into purchaseOrderl ( transno, " &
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
                     "   ocrCode5 " &
                     "  From " &
                     "   ( " &
                     "      ( " &
                     "         SELECT " &
                     "            '" & SqlText(Trim(txtTransNo.Text)) & "' as transno, " &
                     "           '" & Session("brcode") & "' as brcode, " &
                     "           '" & Session("usercd") & "' as usercd, " &
                     "           '" & SqlText(Trim(mItemcode)) & "' as serno, " &
                     "           '" & SqlText(Trim(mItemcode)) & "' as itemcd, " &
                     "           '" & SqlText(Trim(itemName)) & "' as itemnm, " &
                     "           '" & itemPrice & "' as unitprice, " &
                     "           '" & currencyCode & "' as currencyCode, " &
                     "           '" & CDbl(txtExchangeRate.Text) & "' as exchangeRate, " &
                     "           '" & 1.0 & "' as qty, " &
                     "           '' as lnstatus, " &
                     "           '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "' as wrhse, " &
                     "           '" & Trim(UCase(uomcode)) & "' as UoMCode, " &
                     "           now() as dtAdded, " &
                     "           '" & bomID & "' as bomID, " &
                     "           'FG' as bomClass, " &
                     "           '" & dis & "' as discount, " &
                     "           '" & disAmount & "' as discountamount, " &
                     "           '" & inventoryUOM & "' as inventoryUOM, " &
                     "           '" & itemnum & "' as ItemsPerUnit, " &
                     "           '" & taxCode & "' as taxCode, " &
                     "           '" & taxAmount & "' as taxAmount, " &
                     "           '" & lineTotalLocal & "' as lineTotalLocal, " &
                     "           '" & Replace(cboCurrency.SelectedValue, "'", "''") & "' as lineCurrency, " &
                     "           '" & lineTotalForeign & "' as lineTotalForeign, " &
                     "           '" & WarrntTmpl & "' as WarrntTmpl, " &
                     "           '" & Replace(cboDefVatInc.SelectedValue, "'", "''") & "' as vatInc, " &
                     "           IFNULL((" & ocrCode1Value & "),'') as ocrCode, " &
                     "           IFNULL((" & ocrCode2Value & "),'') as ocrCode2, " &
                     "           IFNULL((" & ocrCode3Value & "),'') as ocrCode3, " &
                     "           IFNULL((" & ocrCode4Value & "),'') as ocrCode4, " &
                     "           IFNULL((" & ocrCode5Value & "),'') as ocrCode5, " &
                     "           0 as orderno " &
                     "       ) " &
                     "       UNION ALL " &
                     "       ( " &
                     "         SELECT  " &
                     "           '" & SqlText(Trim(txtTransNo.Text)) & "' as transno, " &
                     "           '" & Session("brcode") & "' as brcode, " &
                     "           '" & Session("usercd") & "' as usercd, " &
                     "           i.itmcode as serno, " &
                     "           i.itmcode as itemcd, " &
                     "           i.itmnme as itemnm, " &
                     "           i.unitprice as unitprice, " &
                     "           '" & currencyCode & "' as currencyCode, " &
                     "           '" & CDbl(txtExchangeRate.Text) & "' as exchangeRate, " &
                     "           (" & 1.0 & " * b.qty) as qty, " &
                     "           '' as lnstatus, " &
                     "           '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "' as wrhse, " &
                     "           b.UoM as UoMCode, " &
                     "           now() as dtAdded, " &
                     "           '" & bomID & "' as bomID, " &
                     "           'FG' as bomClass, " &
                     "           '" & 0 & "' as discount, " &
                     "           '" & 0 & "' as discountamount, " &
                     "           i.inventoryUOM as inventoryUOM, " &
                     "           '" & 1 & "' as ItemsPerUnit, " &
                     "           '" & taxCode & "' as taxCode, " &
                     "           0 as taxAmount, " &
                     "           0 as lineTotalLocal, " &
                     "           '" & Replace(cboCurrency.SelectedValue, "'", "''") & "' as lineCurrency, " &
                     "           0 as lineTotalForeign, " &
                     "           '" & WarrntTmpl & "' as WarrntTmpl, " &
                     "           '" & Replace(cboDefVatInc.SelectedValue, "'", "''") & "' as vatInc, " &
                     "           IFNULL((" & ocrCode1Value & "),'') as ocrCode, " &
                     "           IFNULL((" & ocrCode2Value & "),'') as ocrCode2, " &
                     "           IFNULL((" & ocrCode3Value & "),'') as ocrCode3, " &
                     "           IFNULL((" & ocrCode4Value & "),'') as ocrCode4, " &
                     "           IFNULL((" & ocrCode5Value & "),'') as ocrCode5, " &
                     "           1 as orderno " &
                     "         FROM bomrawmaterials b  " &
                     "         LEFT JOIN Item i on i.itmcode=b.itemcode  " &
                     "         Where b.bomID = '" & bomID & "' and b.bomID <> '0'  " &
                     "       ) " &
                     " ) as t " &
                     " Order by t.orderno "

            ' Inserts the parent line tagged orderno 0 and, when bomID is not 0, one line per
            ' bomrawmaterials row with that bomID tagged orderno 1; sorting by orderno puts the
            ' parent first. Component lines take code, name, unit price and inventory unit from
            ' Item and the unit from the BOM, with quantity 1 times the BOM quantity. Their
            ' discount, tax and totals are 0, so only the parent carries the amounts. Both kinds
            ' store the parent's bomID and class 'FG'.
            BP.RunSQL(strSQL, Session("dbName"))
        End If
    End Sub

#End Region

End Class
