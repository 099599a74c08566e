' Loads the sales order's line grid and header totals for the form, then works out the amount due.
' PopulateItems picks one of four line queries. The choice depends on the document type (Service
' or not) and on whether a transaction number is entered: with none it reads the unsaved lines for
' the session's branch and user, otherwise the lines of a saved order. It binds the grid, shows or
' hides columns and buttons, and rereads the lines to sum line totals and tax. It stores the tax
' group rate in Session("taxrate") and then calls ComputeTotalPaymentDue, which reads that session
' value and the header text boxes to fill the tax and the total payment due.
Imports System.Web.UI
Imports System
Imports QCore
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient



Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' bind information to the item grid based on the selected document type in the header
    ''' </summary>
    Public Sub PopulateItems(Optional sortExpression As String = Nothing)
        ' The grid rows come from one query, and the totals come from a second query over the same
        ' lines, so both queries need the same WHERE clause to keep the grid and the totals in
        ' agreement.
        Dim dt As New DataTable
        ' This BasePage instance is used here only to run queries through GetSQLQuery against the
        ' database named in Session("dbName").
        Dim bp As New BasePage

        Dim sSQL As String = ""
        ' This holds the select-list entries for the line table's user-defined columns, and each
        ' entry ends in a comma.
        Dim sCNameLine As String = ""

        Dim dtCustomL As New DataTable
        ' Each row returned by CustomFields supplies an aliasID, and that aliasID becomes a
        ' U_-prefixed column of salesorderl.
        dtCustomL = CustomFields(g_TableNameLine)

        ' For aliasIDs A and B the result is "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,". The
        ' trailing comma lets it sit between "p.solID, " and ocrCode. With no custom fields it
        ' stays empty and the query is still valid.
        For Each r In dtCustomL.Rows
            If Trim(sCNameLine) = "" Then
                sCNameLine = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                sCNameLine = sCNameLine & "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next

        ' For Service documents itemcd is looked up as an account code in OACT to get the name.
        ' UgpEntry and itmsgrpcod are fixed at '-1' and 0 because no Item join is made.
        If cboDocType.SelectedValue = "Service" Then
            ' An empty transaction number means the order has not been saved yet, so its lines are
            ' still the working rows keyed by branch and user.
            If Trim(txtTransNo.Text) = "" Then
                ' The unsaved lines are those with an empty transno and empty lnstatus that belong
                ' to the current session's brcode and usercd, listed in solid order.
                sSQL = "select p.serNo, " & _
                   "       p.itemcd, " & _
                   "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                   "       p.itemnm, " & _
                   "       p.qty, " & _
                   "       ifnull(p.openQty,p.qty) as openQty, " & _
                   "       ifnull(p.UoMCode,'') as UoMCode, " & _
                   "       '-1' as UgpEntry, " & _
                   "       0 as itmsgrpcod, " & _
                   "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                   "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                   "       ifnull(p.bomID,'0') as bomID, " & _
                   "       ifnull(p.bomClass,'') as bomClass, " & _
                   "       ifnull(p.vatinc,'N') as vatinc, " & _
                   "       ifnull(p.discount,0) as discount, " & _
                   "       FORMAT(ifnull(p.discountamount,0), 2) as discountamount, " & _
                   "       p.inventoryUoM, " & _
                   "       p.ItemsPerUnit, " & _
                   "       p.taxCode, " & _
                   "       FORMAT(IFNULL(p.taxAmount, 0), 2) AS taxAmount, " & _
                   "       IFNULL(p.taxAmount, 0) AS taxAmount1, " & _
                   "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/" & _
                   "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                   "       p.lineCurrency, " & _
                   "       p.currencyCode, " & _
                   "       p.wrhse, " & _
                   "       p.solID, " & sCNameLine & " " & _
                   "       ifnull(ocrCode,'') as ocrCode, " & _
                   "       ifnull(ocrCode2, '') as ocrCode2, " & _
                   "       ifnull(ocrCode3,'') as ocrCode3, " & _
                   "       ifnull(ocrCode4,'') as ocrCode4, " & _
                   "       ifnull(ocrCode5,'') as ocrCode5, " & _
                   "       ifnull(p.WarrntTmpl,'') as WarrntTmpl" & _
                   " From salesorderl p " & _
                   "where p.transno='' " & _
                   "       and p.lnstatus='' " & _
                   "       and p.brcode='" & Session("brcode") & "'" & _
                   "       and p.usercd='" & Session("usercd") & "' " & _
                   "       /*and ( " & _
                   "                (ifnull(p.bomID,'0') = 0) " & _
                   "                or " & _
                   "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                   "           )*/ " & _
                   "Order by p.solid "
            Else
                ' A saved order is read by its escaped transaction number alone, with no lnstatus,
                ' branch or user filter.
                sSQL = "select p.serNo, " & _
                     "       p.itemcd, " & _
                     "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                     "       p.itemnm, " & _
                     "       p.qty, " & _
                     "       ifnull(p.openQty,p.qty) as openQty, " & _
                   "       ifnull(p.UoMCode,'') as UoMCode, " & _
                   "       '-1' as UgpEntry, " & _
                   "       0 as itmsgrpcod, " & _
                     "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                     "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                     "       ifnull(p.bomID,'0') as bomID, " & _
                     "       ifnull(p.bomClass,'') as bomClass, " & _
                     "       ifnull(p.vatinc,'N') as vatinc, " & _
                     "       ifnull(p.discount,0) as discount, " & _
                     "       FORMAT(ifnull(p.discountamount,0), 2) as discountamount, " & _
                     "       p.inventoryUoM, " & _
                     "       p.ItemsPerUnit, " & _
                     "       p.taxCode, " & _
                     "       FORMAT(IFNULL(p.taxAmount, 0), 2) AS taxAmount, " & _
                     "       IFNULL(p.taxAmount, 0) AS taxAmount1, " & _
                     "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/" & _
                     "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                     "       p.lineCurrency, " & _
                     "       p.currencyCode, " & _
                     "       p.wrhse, " & _
                     "       p.solID, " & sCNameLine & " " & _
                     "       ifnull(ocrCode,'') as ocrCode, " & _
                     "       ifnull(ocrCode2, '') as ocrCode2, " & _
                     "       ifnull(ocrCode3,'') as ocrCode3, " & _
                     "       ifnull(ocrCode4,'') as ocrCode4, " & _
                     "       ifnull(ocrCode5,'') as ocrCode5, " & _
                     "       ifnull(p.WarrntTmpl,'') as WarrntTmpl" & _
                     " From salesorderl p " & _
                     "where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'" & _
                     "        /*and (" & _
                     "                 (ifnull(p.bomID,'0') = 0)" & _
                     "                 or" & _
                     "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG'" & _
                     "            )*/" & _
                     " Order by p.solid  "
            End If

        Else
            ' Non-Service documents take the display name from itemnm and read UgpEntry and
            ' itmsgrpcod from the Item master.
            If Trim(txtTransNo.Text) = "" Then
                ' The LEFT JOIN keeps lines whose itemcd has no Item row. Those lines get UgpEntry
                ' '-1' and itmsgrpcod 0 through the ifnull defaults.
                sSQL = "select ifnull(p.serNo,'') as serNo, " & _
                   "       p.itemcd, " & _
                   "       p.itemnm as name, " & _
                   "       p.itemnm, " & _
                   "       p.qty, " & _
                   "       ifnull(p.openQty,p.qty) as openQty, " & _
                   "       ifnull(p.UoMCode,'') as UoMCode, " & _
                   "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                         "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                   "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                   "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                   "       ifnull(p.bomID,'0') as bomID, " & _
                   "       ifnull(p.bomClass,'') as bomClass, " & _
                   "       ifnull(p.discount,0) as discount, " & _
                   "       FORMAT(ifnull(p.discountamount,0), 2) as discountamount, " & _
                     "       ifnull(p.vatinc,'N') as vatinc, " & _
                   "       ifnull(p.inventoryUoM,'') as inventoryUoM, " & _
                   "       ifnull(p.ItemsPerUnit,'') as ItemsPerUnit, " & _
                   "       ifnull(p.taxCode,'') as taxCode, " & _
                   "       FORMAT(IFNULL(p.taxAmount, 0), 2) AS taxAmount, " & _
                   "       IFNULL(p.taxAmount, 0) AS taxAmount1, " & _
                   "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/" & _
                   "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                    "       ifnull(p.lineCurrency,'') as lineCurrency, " & _
                    "       ifnull(p.currencyCode,'') as currencyCode, " & _
                    "       ifnull(p.wrhse,'') as wrhse, " & _
                   "       p.solID, " & sCNameLine & " " & _
                   "       ifnull(ocrCode,'') as ocrCode, " & _
                   "       ifnull(ocrCode2,'') as ocrCode2, " & _
                   "       ifnull(ocrCode3,'') as ocrCode3, " & _
                   "       ifnull(ocrCode4,'') as ocrCode4, " & _
                   "       ifnull(ocrCode5,'') as ocrCode5, " & _
                   "       ifnull(p.WarrntTmpl,'') as WarrntTmpl" & _
                   " From salesorderl p " & _
                   "Left Join Item I on p.itemcd = I.itmcode " & _
                   "where p.transno='' " & _
                   "       and p.lnstatus='' " & _
                   "       and p.brcode='" & Session("brcode") & "'" & _
                   "       and p.usercd='" & Session("usercd") & "' " & _
                   "       /*and ( " & _
                   "                (ifnull(p.bomID,'0') = 0) " & _
                   "                or " & _
                   "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                   "           )*/ " & _
                   "Order by p.solid  "
            Else
                ' This is the same non-Service column list as the unsaved query, filtered by the
                ' saved transaction number instead.
                sSQL = "select ifnull(p.serNo,'') as serNo, " & _
                     "       p.itemcd, " & _
                     "       p.itemnm as name, " & _
                     "       p.itemnm, " & _
                     "       p.qty, " & _
                     "       ifnull(p.openQty,p.qty) as openQty, " & _
                     "       ifnull(p.UoMCode,'') as UoMCode, " & _
                     "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                         "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                     "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                     "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                     "       ifnull(p.bomID,'0') as bomID, " & _
                     "       ifnull(p.bomClass,'') as bomClass, " & _
                     "       ifnull(p.discount,0) as discount, " & _
                     "       FORMAT(ifnull(p.discountamount,0), 2) as discountamount, " & _
                     "       ifnull(p.vatinc,'N') as vatinc, " & _
                     "       ifnull(p.inventoryUoM,'') as inventoryUoM, " & _
                     "       ifnull(p.ItemsPerUnit,'') as ItemsPerUnit, " & _
                     "       ifnull(p.taxCode,'') as taxCode, " & _
                     "       FORMAT(IFNULL(p.taxAmount, 0), 2) AS taxAmount, " & _
                     "       IFNULL(p.taxAmount, 0) AS taxAmount1, " & _
                     "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/" & _
                     "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                    "       ifnull(p.lineCurrency,'') as lineCurrency, " & _
                    "       ifnull(p.currencyCode,'') as currencyCode, " & _
                    "       ifnull(p.wrhse,'') as wrhse, " & _
                     "       p.solID, " & sCNameLine & " " & _
                     "       ifnull(ocrCode,'') as ocrCode, " & _
                     "       ifnull(ocrCode2,'') as ocrCode2, " & _
                     "       ifnull(ocrCode3,'') as ocrCode3, " & _
                     "       ifnull(ocrCode4,'') as ocrCode4, " & _
                     "       ifnull(ocrCode5,'') as ocrCode5, " & _
                     "       ifnull(p.WarrntTmpl,'') as WarrntTmpl" & _
                     " From salesorderl p " & _
                     "Left Join Item I on p.itemcd = I.itmcode " & _
                     "where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'" & _
                     "        /*and (" & _
                     "                 (ifnull(p.bomID,'0') = 0)" & _
                     "                 or" & _
                     "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG'" & _
                     "            )*/" & _
                     " Order by p.solid  "
            End If
        End If


        ' dt is reused further down for the tax group lookup, so it stops holding the grid rows
        ' after this method's second query.
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        ' Each sorted call flips SortDirection before applying it, so sorting twice in a row
        ' alternates the order. Any value other than "ASC", including an empty one, becomes "ASC".
        ' Columns built with FORMAT come back as text and sort as text.
        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If

        ' The first line's warehouse and VAT-inclusive flag become the header defaults. The
        ' drop-downs must contain those values for the assignment to succeed.
        If dt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dt.Rows(0)("wrhse").ToString
            cboDefVatInc.SelectedValue = dt.Rows(0)("vatinc").ToString
        End If

        gvList.DataBind()

        ' Column 16 and the add button appear only while the order is unsaved, so lines of a saved
        ' order cannot be added this way.
        If Trim(txtTransNo.Text) = "" Then
            gvList.Columns(16).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(16).Visible = False
            btnAddItem.Visible = False
        End If

        ' The column indexes follow the grid's declared column order. Service documents show
        ' column 3 and hide the item-specific columns, and other types do the reverse.
        If cboDocType.SelectedValue = "Service" Then
            gvList.Columns(3).Visible = True
            gvList.Columns(4).Visible = False
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False
            gvList.Columns(12).Visible = False
            gvList.Columns(15).Visible = False
            gvList.Columns(19).Visible = False
        Else
            gvList.Columns(3).Visible = False
            gvList.Columns(4).Visible = True
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = True
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = True
            gvList.Columns(9).Visible = True
            gvList.Columns(12).Visible = True
            gvList.Columns(15).Visible = True
            gvList.Columns(19).Visible = True
        End If

        Dim dtCurrency As New DataTable

        ' This second read feeds the totals. It orders lines by dtAdded, formats exchangeRate to 6
        ' decimals, and includes no custom fields.
        If Trim(txtTransNo.Text) = "" Then
            sSQL = "select p.serNo, " & _
                   "       p.itemcd, " & _
                   "       p.itemnm, " & _
                   "       p.qty, " & _
                   "       p.openqty as openQty, " & _
                   "       ifnull(p.UoMCode,'') as UoMCode, " & _
                   "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                   "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                   "       ifnull(p.bomID,'0') as bomID, " & _
                   "       ifnull(p.bomClass,'') as bomClass, " & _
                   "       ifnull(p.vatinc,'N') as vatinc, " & _
                   "       p.discount, " & _
                   "       FORMAT(ifnull(p.discountamount,0), 2) as discountamount, " & _
                   "       p.inventoryUoM, " & _
                   "       p.ItemsPerUnit, " & _
                   "       p.taxCode, " & _
                   "       FORMAT(IFNULL(p.taxAmount, 0), 2) AS taxAmount, " & _
                   "       IFNULL(p.taxAmount, 0) AS taxAmount1, " & _
                   "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/" & _
                   "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                   "       ifnull(p.lineCurrency,'PHP') as lineCurrency, " & _
                    "       ifnull(p.currencyCode,'') as currencyCode, " & _
                    "       ifnull(p.wrhse,'') as wrhse, " & _
                   "       p.solID" & _
                   " From salesorderl p " & _
                   "Left Join Item I on p.itemcd = I.itmcode " & _
                   "where p.transno='' " & _
                   "       and p.lnstatus='' " & _
                   "       and p.brcode='" & Session("brcode") & "'" & _
                   "       and p.usercd='" & Session("usercd") & "' " & _
                   "       /*and ( " & _
                   "                (ifnull(p.bomID,'0') = 0) " & _
                   "                or " & _
                   "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                   "           )*/ " & _
                   "Order by p.dtAdded "
        Else
            ' In the saved-order version openQty falls back to 0, whereas the unsaved version
            ' returns p.openqty without a fallback.
            sSQL = "select p.serNo, " & _
                 "       p.itemcd, " & _
                 "       p.itemnm, " & _
                 "       p.qty, " & _
                 "       ifnull(p.openQty,0) as openQty, " & _
                 "       ifnull(p.UoMCode,'') as UoMCode, " & _
                 "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                 "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                 "       ifnull(p.bomID,'0') as bomID, " & _
                 "       ifnull(p.bomClass,'') as bomClass, " & _
                 "       ifnull(p.vatinc,'N') as vatinc, " & _
                 "       p.discount, " & _
                 "       FORMAT(ifnull(p.discountamount,0), 2) as discountamount, " & _
                 "       p.inventoryUoM, " & _
                 "       p.ItemsPerUnit, " & _
                 "       p.taxCode, " & _
                 "       FORMAT(IFNULL(p.taxAmount, 0), 2) AS taxAmount, " & _
                 "       IFNULL(p.taxAmount, 0) AS taxAmount1, " & _
                 "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/" & _
                 "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                 "       ifnull(p.lineCurrency,'PHP') as lineCurrency, " & _
                    "       ifnull(p.currencyCode,'') as currencyCode, " & _
                    "       ifnull(p.wrhse,'') as wrhse, " & _
                 "       p.solID" & _
                 " From salesorderl p " & _
                   "Left Join Item I on p.itemcd = I.itmcode " & _
                 "where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'" & _
                 "        /*and (" & _
                 "                 (ifnull(p.bomID,'0') = 0)" & _
                 "                 or" & _
                 "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG'" & _
                 "            )*/" & _
                 " Order by p.dtAdded "
        End If
        ' dtCurrency is the source for the tax rate, the exchange rate text, the line sums and the
        ' header locks below.
        dtCurrency = bp.GetSQLQuery(sSQL, Session("dbName"))
        If dtCurrency.Rows.Count > 0 Then

            ' The tax code of the first line by dtAdded alone decides the rate used for the whole
            ' order.
            sSQL = "select rate from taxgroup where code='" & dtCurrency.Rows(0)("taxcode") & "'"
            dt = bp.GetSQLQuery(sSQL, Session("dbName"))

            If dt.Rows.Count > 0 Then
                ' ComputeTotalPaymentDue reads this session value as a percentage. For example, a
                ' stored 12 gives a tax of 12% of the total before discount.
                Session("taxrate") = dt.Rows(0)("rate").ToString
            Else
                ' A tax code with no taxgroup row gives a rate of 0. When the order has no lines
                ' at all, Session("taxrate") keeps whatever an earlier call left there.
                Session("taxrate") = 0
            End If
        End If

        ' LineTotal sums the formatted lineTotal column. vatAmount sums the formatted tax, and
        ' finalVatAmount sums the unformatted taxAmount1 used for the subtraction below.
        Dim LineTotal As Double = 0
        Dim vatAmount As Double = 0
        Dim finalVatAmount As Double = 0
        For Each r In dtCurrency.Rows
            vatAmount = vatAmount + CDbl(r("taxAmount"))
            finalVatAmount = finalVatAmount + CDbl(r("taxAmount1"))
            ' This is reassigned on every row, so the exchange rate shown is the one on the last
            ' line by dtAdded.
            txtExchangeRate.Text = FormatNumber(CDbl(r("exchangeRate")), 6)
            ' Both branches add lineTotal the same way, so LineTotal is the plain sum of all line
            ' totals whatever vatinc holds.
            If r("vatinc") = "N" Then
                LineTotal = LineTotal + CDbl(r("lineTotal"))
            Else
                LineTotal = LineTotal + CDbl(r("lineTotal"))
            End If

            txtExchangeRate.Text = FormatNumber(CDbl(r("exchangeRate")), 6)
        Next

        ' The document currency text mirrors the header currency drop-down and is not read from
        ' the lines.
        txtDocCurrency.Text = cboCurrency.SelectedValue


        ' dtCurrency holds the order's lines. Any line locks the document type, exchange rate and
        ' Copy From.
        If dtCurrency.Rows.Count > 0 Then

            cboDocType.Enabled = False
            txtExchangeRate.Enabled = False
            btnCopyFrom.Enabled = False
        End If

        ' Starting from the gross line sum, two lines of 1120 and 560 carrying tax of 120 and 60
        ' give 1680 here.
        txtTotalBeforeDiscount.Text = LineTotal

        ' Every currency case writes the same summed tax. ComputeTotalPaymentDue then overwrites
        ' txtTax with a value computed from the session rate.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = vatAmount
        Else
            If cboCurrency.SelectedValue = "PHP" Then
                txtTax.Text = vatAmount
            Else
                txtTax.Text = vatAmount
            End If
        End If
        ' Implicit conversion turns the text into a number. Continuing the example, 1680 − 180
        ' leaves 1500 as the total before discount.
        txtTotalBeforeDiscount.Text = txtTotalBeforeDiscount.Text - finalVatAmount

        ' This runs last so that it sees the total before discount and the session tax rate set
        ' above.
        ComputeTotalPaymentDue()
    End Sub


    ''' <summary>
    ''' compute the total before and after discount
    ''' </summary>
    Public Sub ComputeTotalPaymentDue()
        ' Each amount box is normalised to a two-decimal string, and non-numeric text becomes
        ' "0.00", so the CDbl calls below always receive numeric text.
        If IsNumeric(txtTotalBeforeDiscount.Text) = True Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) = True Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) = True Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If
        
        ' freeAmount is the amount subtracted from the total due. It is derived from the discount
        ' text through VB's implicit string-to-number conversion.
        Dim freeAmount As Double
        ' When the default VAT-inclusive flag is "Y" and the discount is nonzero, the discount is
        ' divided by 1.12, so a discount of 112.00 becomes 100. Otherwise the discount is used as
        ' entered.
        If cboDefVatInc.SelectedValue = "Y" And txtDiscount.Text <> 0 Then
            freeAmount = CDbl(txtDiscount.Text) / 1.12
        Else
            freeAmount = txtDiscount.Text
        End If
        Dim SQL As String
        Dim bp = New BasePage
        Dim dt As New DataTable


        ' This finds out whether the customer's ECVatGroup is one of the three listed codes. The
        ' customer code is escaped before it is placed in the SQL.
        SQL = "select ECVatGroup from customer where `code` = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' AND ECVatGroup IN ('ONREG','VOX','VOZ') "
        dt = bp.GetSQLQuery(SQL, Session("dbname"))
        If dt.Rows.Count > 0 Then
            ' For a customer in those groups the tax is zero and the full discount is subtracted,
            ' so the 1.12 division above does not apply.
            txtTax.Text = 0
            freeAmount = CDbl(txtDiscount.Text)
        Else
            ' Otherwise the tax is the total before discount times the session rate over 100: 1500
            ' at a rate of 12 gives 180.00.
            txtTax.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) * (Session("taxrate") / 100), 2)
        End If

        ' With a total before discount of 1500, freight 0, tax 180 and a discount of 112 with
        ' vatinc "Y", the total due is 1500 + 0 + 180 − 100 = 1,580.00. For a customer in the
        ' listed groups it is 1500 + 0 + 0 − 112 = 1,388.00.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - freeAmount, 2)


    End Sub

End Class
