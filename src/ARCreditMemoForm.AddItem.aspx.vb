' Adds one line, or a set of lines, to the credit memo held under the session's transaction number
' by writing rows into arcreditmemol. AddItem first reads the customer's tax group and rate, VAT
' status, price list and withholding code. It then either blanks the line for Service documents or
' loads the item's price, units and BOM id. Both branches then compute VAT, withholding tax and
' the two line totals, resolve up to five dimension codes from configurable SQL fragments, and run
' a single INSERT. The non-service INSERT also copies the item's BOM raw materials as extra rows.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "''")
    End Function
#End If

    ''' <summary>
    ''' mItemcode is the item to add and is stored as both serno and itemcd. The effect is only the
    ''' inserted rows. The customer code, document type, currency, exchange rate, warehouse and
    ''' VAT-inclusive default are read from page controls, and dbName, brcode, usercd and transNo
    ''' from Session, so all of these must be set before the call.
    ''' </summary>
    Sub AddItem(ByVal mItemcode As String)
        Dim str As String = ""
        Dim DB As New BasePage
        Dim dt As New DataTable
        Dim UOM As String = ""
        Dim invUOM As String = ""
        Dim vatAmount As Double = 0
        Dim vatcode As String = ""
        Dim vatstatus As String = ""
        Dim adjvat As Double = 0
        Dim discamnt As Double = 0
        Dim newPrice As Double = 0
        Dim ItemName As String = ""
        Dim priceLvl As String = ""
        Dim itemCategory As String = ""
        Dim bomID As String = ""
        Dim linetot As Double = 0
        Dim adjWtaxAmount As Double = 0
        ' curRate is written as currencyCode on every row, while the currency chosen on the page
        ' goes to lineCurrency.
        Dim curRate As String = "PHP"
        Dim recalcAmount As Double = 0
        Dim recalcpriceWithVat As Double = 0
        ' qty ends up holding the item's numinsales value and multiplies the price. It stays 1 on
        ' the Service path or when no item row is found.
        Dim qty As Double = 1
        Dim isSalesBom As String = ""
        Dim WTaxCode As String = ""
        ' Starts from the page's VAT-inclusive choice, and the customer lookup may force it to Y.
        ' Only this variable drives the VAT and withholding formulas; the vatinc column stores the
        ' unchanged combo value.
        Dim inputInclusive As String = cboDefVatInc.SelectedValue
        Dim ListOfItems As New DataTable

        ' The left joins keep the customer row when no tax group or price list matches, and the
        ' ifnull defaults then give rate 0 and empty names and codes.
        str = "select  " & _
              "ifnull(c.ECVatGroup,'') as ECVatGroup, " & _
              "         ifnull(t.name,'L') as taxName, " & _
              "         ifnull(p.listname,'') as listname, " & _
              "         ifnull(c.VatStatus,'') as VatStatus, " & _
              "         ifnull(c.WtCode,'') as WtCode, " & _
              "         ifnull(t.rate,'0') as rate " & _
              "From Customer c " & _
              "Left Join TaxGroup T on c.ECVatGroup = T.code " & _
              "Left Join pricelist P on c.listnum=P.listnum " & _
              "where c.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "' "

        ListOfItems = DB.GetSQLQuery(str, Session("dbName"))
        ' If no customer matches, the loop does nothing and the defaults stay: empty codes and a
        ' VAT rate of 0, so no VAT is charged. If several rows come back, the last one wins.
        For Each r In ListOfItems.Rows
            vatcode = r("ECVatGroup")
            vatAmount = r("rate")
            vatstatus = r("VatStatus")
            priceLvl = r("listname")
            WTaxCode = r("wtcode")
            ' A customer whose tax group is VAT03 always gets VAT-inclusive arithmetic, whatever
            ' the combo says.
            If UCase(vatcode) = "VAT03" Then inputInclusive = "Y"
        Next

        ' Service documents use no item data. The price, name, units and totals are zeroed and the
        ' class set to FG, so the VAT, withholding and total amounts computed below all come out
        ' 0.
        If cboDocType.SelectedValue = "Service" Then
            newPrice = 0
            ItemName = ""
            UOM = ""
            itemCategory = ""
            invUOM = ""
            isSalesBom = "FG"
            bomID = 0
            qty = 1
            linetot = 0


        Else
            'begin item
            str = "SELECT ifnull(p.price,0) as price," & _
                  "       ifnull(i.itmnme,'') as itmnme," & _
                  "       ifnull(i.salesUOM,'') as salesUOM," & _
                  "       ifnull(i.inventoryUoM,'') as inventoryUoM, " & _
                  "        ifnull(i.numinsales,1) as numinsales," & _
                  "       ifnull(i.itmsgrpcod,'') as itmsgrpcod," & _
                  "       ifnull(i.isSalesBom,0) as isSalesBom," & _
                  "       ifnull(i.bomID,0) as bomID" & _
                  " FROM ITEM i" & _
                  " LEFT JOIN prclst p on i.itmcode=p.itemcode and p.listname='" & SqlText(priceLvl) & "' and p.brcode='" & SqlText(Session("brcode")) & "' " & _
                  "Where i.itmcode = '" & SqlText(mItemcode) & "'"

            ' The price comes from prclst only for the customer's price list and the session
            ' branch, and is 0 when nothing matches. This query must run after the customer lookup
            ' because it uses priceLvl.
            dt = DB.GetSQLQuery(str, Session("dbName"))
            For Each r In dt.Rows
                ' If the item code matches no row, the name and units stay empty and qty stays 1,
                ' and a line with price 0 is still inserted.
                newPrice = r("price")
                ItemName = r("itmnme")
                UOM = r("salesUOM")
                itemCategory = r("itmsgrpcod")
                invUOM = r("inventoryUoM")
                isSalesBom = r("isSalesBom")
                bomID = r("bomID")
                qty = r("numinsales")
                ' linetot is price times numinsales. For example, a price of 50 and numinsales of
                ' 12 give 600. The value is later stored as unitprice.
                linetot = newPrice * qty
            Next
            'end item

        End If


        'currency to php
        If cboCurrency.SelectedValue <> "PHP" Then
            ' IsNumeric is checked first because CDbl on non-numeric text would throw. A blank,
            ' non-numeric or zero rate is reset to 1, which leaves the total unchanged.
            If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
            If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"
            ' Only linetot is converted here. For example, 600 at rate 56 becomes 33600. The VAT,
            ' withholding and recalc amounts below still start from the unconverted newPrice.
            linetot = linetot * CDbl(txtExchangeRate.Text)
        End If

        ' The Service and item branches repeat the same VAT, withholding and dimension logic, and
        ' only their INSERT statements differ. A change to one branch must be mirrored in the
        ' other for the two kinds of line to agree.
        If cboDocType.SelectedValue = "Service" Then
            UOM = "" : invUOM = ""
            qty = 1
            discamnt = 0
            ' VAT is computed only when the tax group has a positive rate and the customer's VAT
            ' status is L. Otherwise adjvat is 0.
            If vatAmount > 0 And vatstatus = "L" Then
                If UCase(inputInclusive) = "Y" Then
                    ' For inclusive prices, the VAT already inside the gross is gross minus gross
                    ' divided by (1 + rate). For example, 112 at 12% gives 112 - 100 = 12.
                    adjvat = newPrice * qty - discamnt - ((newPrice * qty - discamnt) / (1 + (vatAmount / 100)))
                Else
                    ' For exclusive prices, VAT is added on top: 100 at 12% gives 12.
                    adjvat = (newPrice * qty - discamnt) * (vatAmount / 100)
                End If
            Else
                adjvat = 0
            End If


            'compute wtax
            If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = 1
            ' Picks the newest withholding rate whose effective date has already passed. An empty
            ' or unknown wtcode returns no row, which leaves adjWtaxAmount at 0.
            Dim dtWtax As New DataTable
            str = "Select Rate," & _
                  "        category," & _
                  "        BaseType " & _
                  "FRom withholdingtax " & _
                  "Where wtcode = '" & SqlText(WTaxCode) & "' " & _
                  "   and effecDate < now() " & _
                  "Order by effecdate desc Limit 1"
            dtWtax = DB.GetSQLQuery(str, Session("dbName"))
            For Each r In dtWtax.Rows
                ' BaseType N taxes the amount net of VAT, and any other value taxes the gross. At
                ' 2%, an inclusive 112 gives (112 - 12) * 0.02 = 2, and an exclusive 100 gives 100
                ' * 0.02 = 2.
                If Trim(r("BaseType")) = "N" Then
                    'Net of Vat
                    If UCase(inputInclusive) = "Y" Then
                        adjWtaxAmount = ((newPrice * qty) - discamnt - adjvat) * (r("rate") / 100)
                    Else
                        adjWtaxAmount = ((newPrice * qty) - discamnt) * (r("rate") / 100)
                    End If
                Else
                    ' For the gross base with inclusive prices, the price already contains VAT:
                    ' 112 * 0.02 = 2.24.
                    If UCase(inputInclusive) = "Y" Then
                        'Gross of Vat begin
                        adjWtaxAmount = ((newPrice * qty) - discamnt) * (r("rate") / 100)
                    Else
                        ' For the gross base with exclusive prices, the VAT is added back first:
                        ' (100 + 12) * 0.02 = 2.24.
                        adjWtaxAmount = ((newPrice * qty) - discamnt + adjvat) * (r("rate") / 100)
                    End If
                    'Gross of Vat end
                End If

                If Trim(r("category")) = "I" Then
                    adjWtaxAmount = adjWtaxAmount
                Else
                    adjWtaxAmount = adjWtaxAmount
                End If
            Next


            ' recalcAmount is the VAT-inclusive amount in both modes. Inclusive prices already
            ' contain VAT, and exclusive ones get adjvat added, so 112 inclusive and 100 + 12
            ' exclusive both give 112. It is written to lineTotalLocal.
            If UCase(inputInclusive) = "Y" Then
                recalcAmount = (newPrice * qty) - discamnt
            Else
                recalcAmount = (newPrice * qty) - discamnt + adjvat
            End If
            ' recalcAmount times the exchange rate is written to lineTotalForeign. With a rate of
            ' 1 the two totals are equal.
            recalcpriceWithVat = recalcAmount * CDbl(txtExchangeRate.Text)
            Dim DimActive, DimDesc, Accountcode, dim4Active, dim5Active As String
            Dim ocrcode1, ocrcode2, ocrcode3, ocrcode4, ocrcode5 As String
            DimActive = ""
            DimDesc = ""
            Accountcode = ""
            dim4Active = ""
            dim5Active = ""
            ' Each code defaults to the SQL literal '', so an inactive dimension inserts as
            ' IFNULL(( '' ),'') and stores an empty string.
            ocrcode1 = "''"
            ocrcode2 = "''"
            ocrcode3 = "''"
            ocrcode4 = "''"
            ocrcode5 = "''"

            'get ocrcodes here by iterating dimensions
            'note : please do not change the get basic parameters code above & below for consistent pattern
            Dim dtDim As New DataTable
            ' Reads every dimension's active flag, with 0 as the default. The flags are matched
            ' only by the exact names Dimension 1 to Dimension 5. DimDesc and Accountcode hold the
            ' flags of dimensions 2 and 3, not descriptions or accounts. An unmatched name is
            ' ignored.
            str = "Select dimName," & _
                  "       ifnull(dimActive,0) as dimActive," & _
                  "       ifnull(DimDesc,'') as DimDesc " & _
                  "From dimension Order by dimcode "
            dtDim = DB.GetSQLQuery(str, Session("dbName"))
            For Each dRow In dtDim.Rows
                Select Case dRow("dimName")
                    Case "Dimension 1"
                        DimActive = dRow("dimActive")
                    Case "Dimension 2"
                        DimDesc = dRow("dimActive")
                    Case "Dimension 3"
                        Accountcode = dRow("dimActive")
                    Case "Dimension 4"
                        dim4Active = dRow("dimActive")
                    Case "Dimension 5"
                        dim5Active = dRow("dimActive")
                End Select
            Next


            ' The string flag is compared with 1 numerically. For an active dimension, the qfields
            ' row for module 60 and field ocrCode holds a SQL expression that yields the default
            ' code. If there is no such row, the value stays ''. If there are several rows, the
            ' last one is used.
            If DimActive = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode1 = r("queryString")
                Next
                ' The placeholders are filled with escaped values because the fragment is pasted
                ' into the INSERT as a subquery. None of the three placeholder names is a prefix
                ' of another, so the order of replacement does not matter.
                ocrcode1 = Replace(ocrcode1, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode1 = Replace(ocrcode1, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode1 = Replace(ocrcode1, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode1 = "''"
            End If


            ' This block does the same lookup for dimension 2, using the flag held in DimDesc and
            ' the qfields field ocrCode2.
            If DimDesc = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode2' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode2 = r("queryString")
                Next
                ocrcode2 = Replace(ocrcode2, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode2 = Replace(ocrcode2, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode2 = Replace(ocrcode2, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode2 = "''"
            End If

            ' This block does the same lookup for dimension 3, using the flag held in Accountcode
            ' and the field ocrCode3.
            If Accountcode = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode3' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode3 = r("queryString")
                Next
                ocrcode3 = Replace(ocrcode3, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode3 = Replace(ocrcode3, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode3 = Replace(ocrcode3, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode3 = "''"
            End If

            ' Dimensions 4 and 5 follow the same pattern, using the fields ocrCode4 and ocrCode5.
            If dim4Active = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode4' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode4 = r("queryString")
                Next
                ocrcode4 = Replace(ocrcode4, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode4 = Replace(ocrcode4, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode4 = Replace(ocrcode4, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode4 = "''"
            End If

            If dim5Active = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode5' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode5 = r("queryString")
                Next
                ocrcode5 = Replace(ocrcode5, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode5 = Replace(ocrcode5, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode5 = Replace(ocrcode5, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode5 = "''"
            End If

            'insert item to table list
            str = "Insert Into arcreditmemol (" & _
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
                  " ) Values (" & _
                  "  '" & SqlText(Session("transNo")) & "', " & _
                  " '" & SqlText(Session("brcode")) & "', " & _
                  " '" & SqlText(Session("usercd")) & "', " & _
                  " '" & SqlText(Trim(mItemcode)) & "', " & _
                  " '" & SqlText(Trim(mItemcode)) & "', " & _
                  " '" & SqlText(Trim(ItemName)) & "', " & _
                  " '" & linetot & "', " & _
                  " '" & curRate & "', " & _
                  " '" & CDbl(txtExchangeRate.Text) & "', " & _
                  " '" & 1 & "', " & _
                  " '', " & _
                  " '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                  " '" & SqlText(Trim(UCase(UOM))) & "', " & _
                  " '" & discamnt & "', " & _
                  " '" & SqlText(invUOM) & "', " & _
                  " '" & qty & "', " & _
                  " '" & SqlText(vatcode) & "', " & _
                  " '" & adjvat & "', " & _
                  " '" & recalcAmount & "', " & _
                  " '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                  " '" & recalcpriceWithVat & "', " & _
                  " '" & IIf(WTaxCode = "", "N", "Y") & "', " & _
                  " '" & adjWtaxAmount & "', " & _
                  " '" & SqlText(cboDefVatInc.SelectedValue) & "', " & _
                  " now(), " & _
                  " IFNULL((" & ocrcode1 & "),''), " & _
                  " IFNULL((" & ocrcode2 & "),''), " & _
                  " IFNULL((" & ocrcode3 & "),''), " & _
                  " IFNULL((" & ocrcode4 & "),''), " & _
                  " IFNULL((" & ocrcode5 & "),'') " & _
                  " ) "
            ' Inserts one row. The qty column is always 1, while the numinsales value goes to
            ' ItemsPerUnit. Wtax is Y whenever the customer has a withholding code, even if no
            ' rate row was found. Each dimension fragment is wrapped in IFNULL((...),''), so a
            ' fragment that yields NULL or no row stores an empty string.
            DB.RunSQL(str, Session("dbName"))

        Else

            Dim sp As New DataTable

            ' The discount is always 0 when a line is first added, so every formula below reduces
            ' to price times quantity.
            discamnt = 0
            If vatAmount > 0 And vatstatus = "L" Then
                If UCase(inputInclusive) = "Y" Then
                    adjvat = newPrice * qty - discamnt - ((newPrice * qty - discamnt) / (1 + (vatAmount / 100)))
                Else
                    adjvat = (newPrice * qty - discamnt) * (vatAmount / 100)
                End If
            Else
                adjvat = 0
            End If


            'compute wtax
            Dim dtWtax As New DataTable
            ' This is the same withholding lookup as in the Service branch, here applied to the
            ' item's list price. For example, 50 * 12 = 600 exclusive with a net base at 2% gives
            ' 12.
            str = "Select Rate," & _
                  "        category," & _
                  "        BaseType " & _
                  "FRom withholdingtax " & _
                  "Where wtcode = '" & SqlText(WTaxCode) & "' " & _
                  "   and effecDate < now() " & _
                  "Order by effecdate desc Limit 1"
            dtWtax = DB.GetSQLQuery(str, Session("dbName"))
            ' If no withholding row matches, adjWtaxAmount stays 0 but the Wtax flag still follows
            ' whether WTaxCode is empty.
            For Each r In dtWtax.Rows
                If Trim(r("BaseType")) = "N" Then
                    'Net of Vat
                    If UCase(inputInclusive) = "Y" Then
                        adjWtaxAmount = ((newPrice * qty) - discamnt - adjvat) * (r("rate") / 100)
                    Else
                        adjWtaxAmount = ((newPrice * qty) - discamnt) * (r("rate") / 100)
                    End If
                Else
                    If UCase(inputInclusive) = "Y" Then
                        'Gross of Vat begin
                        adjWtaxAmount = ((newPrice * qty) - discamnt) * (r("rate") / 100)
                    Else
                        adjWtaxAmount = ((newPrice * qty) - discamnt + adjvat) * (r("rate") / 100)
                    End If
                    'Gross of Vat end
                End If

                If Trim(r("category")) = "I" Then
                    adjWtaxAmount = adjWtaxAmount
                Else
                    adjWtaxAmount = adjWtaxAmount
                End If
            Next


            ' Uses the same inclusive/exclusive rule as the Service branch. For example, an
            ' exclusive 600 with 12% VAT gives 672.
            If UCase(inputInclusive) = "Y" Then
                recalcAmount = (newPrice * qty) - discamnt
            Else
                recalcAmount = (newPrice * qty) - discamnt + adjvat
            End If
            ' When the currency is PHP, nothing above has checked the text box, so a
            ' non-numeric rate is replaced by 1 here, as on the service path.
            If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = 1
            ' The rate is validated after recalcAmount because recalcAmount does not use it. The
            ' check only has to come before CDbl here and in the INSERT. A PHP rate of 0 is kept,
            ' which makes lineTotalForeign 0.
            recalcpriceWithVat = recalcAmount * CDbl(txtExchangeRate.Text)
            Dim DimActive, DimDesc, Accountcode, dim4Active, dim5Active As String
            Dim ocrcode1, ocrcode2, ocrcode3, ocrcode4, ocrcode5 As String
            DimActive = ""
            DimDesc = ""
            Accountcode = ""
            dim4Active = ""
            dim5Active = ""
            ocrcode1 = "''"
            ocrcode2 = "''"
            ocrcode3 = "''"
            ocrcode4 = "''"
            ocrcode5 = "''"

            'get ocrcodes here by iterating dimensions
            'note : please do not change the get basic parameters code above & below for consistent pattern
            Dim dtDim As New DataTable
            ' The dimension flags are read again, exactly as in the Service branch, because each
            ' branch declares its own locals.
            str = "Select dimName," & _
                  "       ifnull(dimActive,0) as dimActive," & _
                  "       ifnull(DimDesc,'') as DimDesc " & _
                  "From dimension Order by dimcode "
            dtDim = DB.GetSQLQuery(str, Session("dbName"))
            For Each dRow In dtDim.Rows
                Select Case dRow("dimName")
                    Case "Dimension 1"
                        DimActive = dRow("dimActive")
                    Case "Dimension 2"
                        DimDesc = dRow("dimActive")
                    Case "Dimension 3"
                        Accountcode = dRow("dimActive")
                    Case "Dimension 4"
                        dim4Active = dRow("dimActive")
                    Case "Dimension 5"
                        dim5Active = dRow("dimActive")
                End Select
            Next


            ' Each of the five blocks below resolves one default dimension code from qfields in
            ' the same way as the Service branch. The same five codes are then used on the item
            ' row and on every component row.
            If DimActive = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode1 = r("queryString")
                Next
                ocrcode1 = Replace(ocrcode1, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode1 = Replace(ocrcode1, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode1 = Replace(ocrcode1, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode1 = "''"
            End If


            If DimDesc = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode2' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode2 = r("queryString")
                Next
                ocrcode2 = Replace(ocrcode2, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode2 = Replace(ocrcode2, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode2 = Replace(ocrcode2, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode2 = "''"
            End If

            If Accountcode = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode3' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode3 = r("queryString")
                Next
                ocrcode3 = Replace(ocrcode3, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode3 = Replace(ocrcode3, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode3 = Replace(ocrcode3, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode3 = "''"
            End If

            If dim4Active = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode4' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode4 = r("queryString")
                Next
                ocrcode4 = Replace(ocrcode4, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode4 = Replace(ocrcode4, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode4 = Replace(ocrcode4, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode4 = "''"
            End If

            ' This is the last dimension block. After it, every ocrcode holds either a filled SQL
            ' fragment or the literal ''.
            If dim5Active = 1 Then
                'default values
                Dim dt3 As New DataTable
                str = "SELECT queryString From qfields Where isActive=1 and moduleID = '" & 60 & "'" & _
                      "   and fieldName = 'ocrCode5' "
                dt3 = DB.GetSQLQuery(str, Session("dbName"))
                For Each r In dt3.Rows
                    ocrcode5 = r("queryString")
                Next
                ocrcode5 = Replace(ocrcode5, "@customerCode", Trim(SqlText(txtCustomerCode.Text)))
                ocrcode5 = Replace(ocrcode5, "@itemCode", Trim(SqlText(mItemcode)))
                ocrcode5 = Replace(ocrcode5, "@usercd", Trim(SqlText(Session("usercd"))))
            Else
                ocrcode5 = "''"
            End If

            'insert item to table list
            str = "Insert Into arcreditmemol (" & _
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
                  "  ( " & _
                  "   SELECT  " & _
                  "       '" & SqlText(Session("transNo")) & "', " & _
                  "       '" & SqlText(Session("brcode")) & "', " & _
                  "       '" & SqlText(Session("usercd")) & "', " & _
                  "       '" & SqlText(Trim(mItemcode)) & "', " & _
                  "       '" & SqlText(Trim(mItemcode)) & "', " & _
                  "       '" & SqlText(Trim(ItemName)) & "', " & _
                  "       '" & linetot & "', " & _
                  "       '" & curRate & "', " & _
                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                  "       '" & 1 & "', " & _
                  "       '', " & _
                  "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                  "       '" & SqlText(Trim(UCase(UOM))) & "', " & _
                  "       now(), " & _
                  "       '" & 0 & "', " & _
                  "       'FG', " & _
                  "       '" & discamnt & "', " & _
                  "       '" & SqlText(invUOM) & "', " & _
                  "       '" & qty & "', " & _
                  "       '" & SqlText(vatcode) & "', " & _
                  "       '" & adjvat & "', " & _
                  "       '" & recalcAmount & "', " & _
                  "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                  "       '" & recalcpriceWithVat & "', " & _
                  "       '" & IIf(WTaxCode = "", "N", "Y") & "', " & _
                  "       '" & adjWtaxAmount & "', " & _
                  "       '" & SqlText(cboDefVatInc.SelectedValue) & "', " & _
                  "       IFNULL((" & ocrcode1 & "),''), " & _
                  "       IFNULL((" & ocrcode2 & "),''), " & _
                  "       IFNULL((" & ocrcode3 & "),''), " & _
                  "       IFNULL((" & ocrcode4 & "),''), " & _
                  "       IFNULL((" & ocrcode5 & "),'') " & _
                  "   ) " & _
                  "   UNION ALL " & _
                  "   ( " & _
                  "     SELECT  " & _
                  "       '" & SqlText(Session("transNo")) & "', " & _
                  "       '" & SqlText(Session("brcode")) & "', " & _
                  "       '" & SqlText(Session("usercd")) & "', " & _
                  "       i.itmcode, " & _
                  "       i.itmcode, " & _
                  "       i.itmnme, " & _
                  "       i.unitprice, " & _
                  "       '" & curRate & "', " & _
                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                  "       (" & 1 & " * b.qty) , " & _
                  "       '', " & _
                  "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                  "       b.UoM, " & _
                  "       now(), " & _
                  "       '" & 0 & "', " & _
                  "       'RM', " & _
                  "       '" & 0 & "', " & _
                  "       i.inventoryUOM, " & _
                  "       '" & 1 & "', " & _
                  "       '" & SqlText(vatcode) & "', " & _
                  "       0, " & _
                  "       0 , " & _
                  "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                  "       0, " & _
                  "       'N', " & _
                  "       '0', " & _
                  "       '" & SqlText(cboDefVatInc.SelectedValue) & "', " & _
                  "       IFNULL((" & ocrcode1 & "),''), " & _
                  "       IFNULL((" & ocrcode2 & "),''), " & _
                  "       IFNULL((" & ocrcode3 & "),''), " & _
                  "       IFNULL((" & ocrcode4 & "),''), " & _
                  "       IFNULL((" & ocrcode5 & "),'') " & _
                  "     FROM bomrawmaterials b  " & _
                  "     LEFT JOIN Item i on i.itmcode=b.itemcode  " & _
                  "     Where b.bomID = '" & SqlText(bomID) & "'   " & _
                  "   ) " & _
                  "  "
            ' The INSERT ... SELECT ... UNION ALL first writes the item itself as a bomClass FG
            ' row with bomID 0. It then writes one RM row for each bomrawmaterials entry whose
            ' bomID equals the item's bomID. Component rows take their name, price and inventory
            ' unit from Item, their quantity as 1 times b.qty and their unit from b.UoM, with zero
            ' tax and totals and Wtax N. Components are added whenever rows match, whatever
            ' isSalesBom holds. An item with no matching rows gets only the FG row.
            DB.RunSQL(str, Session("dbName"))
        End If
    End Sub

End Class
