' Loads the invoice lines shown in gvList and derives the document's summary figures from them.
' PopulateItems picks one of four line queries, by document type (Service or not) and by whether
' Session("transNo") is empty (this user's unsaved lines for the branch) or names a saved
' transaction. It adds the custom U_ fields, binds the grid with an optional toggled sort, and
' sets which columns and buttons are visible. It then runs a totals query over the same lines,
' stores a tax rate in Session("taxrate"), sums tax and withholding tax into the summary boxes,
' and calls ComputeTotalPaymentDue. That method reads Session("taxrate") and those boxes, so its
' figures match the grid only after PopulateItems has set them.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports BeldeTix.GlobalFunctions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Property SortDirection() As String
#End If

    ''' <summary>
    ''' Two passes over the same set of lines. The first query feeds the grid and the default
    ''' dropdowns. The second, with six-place exchange rates and withholding tax, feeds the totals.
    ''' Passing sortExpression (a grid column name) sorts the bound rows and flips SortDirection, so
    ''' each sorted call reverses the previous order.
    ''' </summary>
    Public Sub PopulateItems(Optional sortExpression As String = Nothing)
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim oBasePage As New BasePage

        Dim wBatch As String = ""

        Dim dtCustomFields As New DataTable
        ' CustomFields returns one row per user-defined line field. Its aliasID values become
        ' U_-prefixed column names, which are added to every query below.
        dtCustomFields = CustomFields(g_TableNameLine)

        ' Each field adds "ifnull(U_x,'') as U_x," with its trailing comma, because the fragment
        ' is always followed by another column. For aliasIDs A and B, wBatch is "ifnull(U_A,'') as
        ' U_A,ifnull(U_B,'') as U_B,". With no custom fields it stays empty and the queries lose
        ' nothing.
        For Each row In dtCustomFields.Rows
            If Trim(wBatch) = "" Then
                wBatch = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            Else
                wBatch = wBatch & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            End If
        Next

        ' Service documents skip the Item join, so UgpEntry and itmsgrpcod come back as the fixed
        ' values '-1' and 0 rather than from the item master.
        If cboDocType.SelectedValue = "Service" Then
            ' An empty transNo means the lines are not yet attached to a transaction. They are
            ' matched by blank transno and lnstatus plus the session's branch and user, so each
            ' user sees only their own draft lines. Under VB's comparison rules an unset session
            ' value also equals "" here.
            If Session("transNo") = "" Then
                strSQL = "select p.serNo, " & _
                             "       p.itemcd, " & _
                             "       p.itemnm, " & _
                             "       p.qty, " & _
                             "       IFNULL(p.openQty, 0) AS openQty, " & _
                             "       ifnull(p.UoMCode,'') as UoMCode, " & _
                             "       '-1' as UgpEntry, " & _
                             "       0 as itmsgrpcod, " & _
                             "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                             "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                             "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                             "       ifnull(p.bomClass,'') as bomClass, " & _
                             "       ifnull(p.wTax,'N') as wTax, " & _
                             "       ifnull(p.vatinc,'N') as vatinc, " & _
                             "       ifnull(p.discount,0) as discount, " & _
                             "       ifnull(p.discountamount,0) as discountamount, " & _
                             "       p.inventoryUoM, " & _
                             "       p.ItemsPerUnit, " & wBatch & _
                             "       p.taxCode, " & _
                             "       p.taxAmount, " & _
                             "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                             "       p.lineCurrency, " & _
                             "       p.currencyCode, " & _
                             "       p.wrhse, " & _
                             "       p.invlID as id, " & _
                             "       ifnull(ocrCode,'') as ocrCode, " & _
                             "       ifnull(ocrCode2, '') as ocrCode2, " & _
                             "       ifnull(ocrCode3,'') as ocrCode3, " & _
                             "       ifnull(ocrCode4,'') as ocrCode4, " & _
                             "       ifnull(ocrCode5,'') as ocrCode5, " & _
                             "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                             "From invoicel p " & _
                             "where p.transno='' " & _
                             "       and p.lnstatus='' " & _
                             "       and p.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'" & _
                             "       and p.usercd='" & MySqlHelper.EscapeString(CStr(Session("usercd")) & "") & "' " & _
                             "       /*and ( " & _
                             "                (ifnull(p.bomID,'0') = 0) " & _
                             "                or " & _
                             "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                             "           )*/ " & _
                             "Order by p.dtAdded,p.invlID  "
            Else
                ' A saved transaction is matched by transno alone, with no branch, user or status
                ' filter. Its session value is escaped like the others before being put into the
                ' SQL text.
                strSQL = "select p.serNo, " & _
                             "       p.itemcd, " & _
                             "       p.itemnm, " & _
                             "       p.qty, " & _
                             "       IFNULL(p.openQty, 0) AS openQty, " & _
                             "       ifnull(p.UoMCode,'') as UoMCode, " & wBatch & _
                             "       '-1' as UgpEntry, " & _
                             "       0 as itmsgrpcod, " & _
                             "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                             "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                             "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                             "       ifnull(p.bomClass,'') as bomClass, " & _
                             "       ifnull(p.wTax,'N') as wTax, " & _
                             "       ifnull(p.vatinc,'N') as vatinc, " & _
                             "       ifnull(p.discount,0) as discount, " & _
                             "       ifnull(p.discountamount,0) as discountamount, " & _
                             "       p.inventoryUoM, " & _
                             "       p.ItemsPerUnit, " & _
                             "       p.taxCode, " & _
                             "       p.taxAmount, " & _
                             "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                             "       p.lineCurrency, " & _
                             "       p.currencyCode, " & _
                             "       p.wrhse, " & _
                             "       p.invlID as id, " & _
                             "       ifnull(ocrCode,'') as ocrCode, " & _
                             "       ifnull(ocrCode2, '') as ocrCode2, " & _
                             "       ifnull(ocrCode3,'') as ocrCode3, " & _
                             "       ifnull(ocrCode4,'') as ocrCode4, " & _
                             "       ifnull(ocrCode5,'') as ocrCode5, " & _
                             "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                             "From invoicel p " & _
                             "where p.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo")) & "") & "' " & _
                             "       /*and ( " & _
                             "                (ifnull(p.bomID,'0') = 0) " & _
                             "                or " & _
                             "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                             "           )*/ " & _
                             "Order by p.dtAdded,p.invlID  "
            End If
        Else
            If Session("transNo") = "" Then
                ' Item lines left-join Item on the item code, so a line whose code has no Item row
                ' is still returned, with UgpEntry '-1' and itmsgrpcod 0 from the ifnull defaults.
                ' lineTotal takes the local amount only when lineCurrency is 'PHP', otherwise the
                ' foreign amount. MySQL format() returns it as text with two decimals.
                strSQL = "select p.serNo, " & _
                         "       p.itemcd, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openQty, 0) as openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & wBatch & _
                         "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                         "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.wTax,'N') as wTax, " & _
                         "       ifnull(p.vatinc,'N') as vatinc, " & _
                         "       ifnull(p.discount,0) as discount, " & _
                         "       ifnull(p.discountamount,0) as discountamount, " & _
                         "       p.inventoryUoM, " & _
                         "       p.ItemsPerUnit, " & _
                         "       p.taxCode, " & _
                         "       p.taxAmount, " & _
                         "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                         "       p.lineCurrency, " & _
                         "       p.currencyCode, " & _
                         "       p.wrhse, " & _
                         "       p.invlID as id, " & _
                         "       ifnull(ocrCode,'') as ocrCode, " & _
                         "       ifnull(ocrCode2, '') as ocrCode2, " & _
                         "       ifnull(ocrCode3,'') as ocrCode3, " & _
                         "       ifnull(ocrCode4,'') as ocrCode4, " & _
                         "       ifnull(ocrCode5,'') as ocrCode5, " & _
                         "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                         "From invoicel p " & _
                         "Left Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno='' " & _
                         "       and p.lnstatus='' " & _
                         "       and p.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'" & _
                         "       and p.usercd='" & MySqlHelper.EscapeString(CStr(Session("usercd")) & "") & "' " & _
                         "       /*and ( " & _
                         "                (ifnull(p.bomID,'0') = 0) " & _
                         "                or " & _
                         "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "           )*/ " & _
                         "Order by p.dtAdded,p.invlID  "
            Else
                ' Same columns and join as the draft query above, but selected by the saved
                ' transaction number.
                strSQL = "select p.serNo, " & _
                         "       p.itemcd, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openQty, 0) AS openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & wBatch & _
                         "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                         "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                         "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.wTax,'N') as wTax, " & _
                         "       ifnull(p.vatinc,'N') as vatinc, " & _
                         "       ifnull(p.discount,0) as discount, " & _
                         "       ifnull(p.discountamount,0) as discountamount, " & _
                         "       p.inventoryUoM, " & _
                         "       p.ItemsPerUnit, " & _
                         "       p.taxCode, " & _
                         "       p.taxAmount, " & _
                         "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                         "       p.lineCurrency, " & _
                         "       p.currencyCode, " & _
                         "       p.wrhse, " & _
                         "       p.invlID as id, " & _
                         "       ifnull(ocrCode,'') as ocrCode, " & _
                         "       ifnull(ocrCode2, '') as ocrCode2, " & _
                         "       ifnull(ocrCode3,'') as ocrCode3, " & _
                         "       ifnull(ocrCode4,'') as ocrCode4, " & _
                         "       ifnull(ocrCode5,'') as ocrCode5, " & _
                         "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                         "From invoicel p " & _
                         "Left Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo")) & "") & "' " & _
                         "       /*and ( " & _
                         "                (ifnull(p.bomID,'0') = 0) " & _
                         "                or " & _
                         "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "           )*/ " & _
                         "Order by p.dtAdded,p.invlID  "
            End If
        End If

        ' The grid query result. It is bound below and also supplies the first line's warehouse
        ' and VAT-inclusive flag.
        dt = oBasePage.GetSQLQuery(strSQL, Session("dbName"))

        ' With at least one line, the warehouse dropdown takes the first line's warehouse. With no
        ' lines, both dropdowns keep their current choices.
        If dt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dt.Rows(0).Item("wrhse").ToString
        End If

        ' Without a sort expression the DataTable is bound in query order (dtAdded, then invlID).
        If sortExpression Is Nothing Then
            gvList.DataSource = dt
        Else
            Dim dataView As DataView = dt.AsDataView()

            ' IIf turns "ASC" into "DESC" and any other value, including an empty one, into "ASC".
            ' The first sorted call is therefore ascending unless SortDirection already holds
            ' "ASC".
            SortDirection = CStr(IIf(SortDirection = "ASC", "DESC", "ASC"))

            ' Gives a DataView sort string such as "itemcd DESC". The name must match a column of
            ' dt, such as an alias above.
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        End If

        gvList.DataBind()

        ' Set again after DataBind, together with the default VAT-inclusive flag that
        ' ComputeTotalPaymentDue later reads to adjust the discount.
        If dt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dt.Rows(0).Item("wrhse").ToString
            cboDefVatInc.SelectedValue = dt.Rows(0).Item("vatinc").ToString
        End If

        ' Column 16 and the add button are shown only for draft lines. Lines of a saved
        ' transaction are displayed without them.
        If Session("transNo") = "" Then
            gvList.Columns(16).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(16).Visible = False
            btnAddItem.Visible = False
        End If

        ' The numbers are positions in gvList.Columns. Inserting or reordering grid columns
        ' changes which column each of these lines shows or hides. Service documents show column 3
        ' and hide the other listed ones, and other types do the reverse.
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
            gvList.Columns(12).Visible = True
            gvList.Columns(15).Visible = True
            gvList.Columns(19).Visible = True
        End If

        ' The totals query uses the same row filter and order as the grid query, so it sums
        ' exactly the displayed lines. It also differs from it: six-place exchange rates,
        ' taxAmount and wtaxAmount forced to 0 when null, and wtaxAmount included.
        Dim dtTotal As New DataTable
        If Session("transNo") = "" Then
            strSQL = "select p.serNo, " & _
                         "       p.itemcd, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openQty, 0) as openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.vatinc,'N') as vatinc, " & _
                         "       p.discount, " & _
                         "       p.inventoryUoM, " & wBatch & _
                         "       p.ItemsPerUnit, " & _
                         "       p.taxCode, " & _
                         "       ifnull(p.taxAmount,0) as taxAmount, " & _
                         "       ifnull(p.wtaxAmount,0) as wtaxAmount, " & _
                         "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                         "       p.lineCurrency, " & _
                         "       p.currencyCode, " & _
                         "       p.wrhse, " & _
                         "       p.invlID as id, " & _
                         "       p.ocrCode, " & _
                         "       p.ocrCode2, " & _
                         "       p.ocrCode3 " & _
                         "From invoicel p " & _
                         "Left Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno='' " & _
                         "       and p.lnstatus='' " & _
                         "       and p.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'" & _
                         "       and p.usercd='" & MySqlHelper.EscapeString(CStr(Session("usercd")) & "") & "' " & _
                         "       /*and ( " & _
                         "                (ifnull(p.bomID,'0') = 0) " & _
                         "                or " & _
                         "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "           )*/ " & _
                         "Order by p.dtAdded,p.invlID "
        Else
            strSQL = "select p.serNo, " & _
                         "       p.itemcd, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openQty, 0) as openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.vatinc,'N') as vatinc, " & _
                         "       p.discount, " & _
                         "       p.inventoryUoM, " & wBatch & _
                         "       p.ItemsPerUnit, " & _
                         "       p.taxCode, " & _
                         "       ifnull(p.taxAmount,0) as taxAmount, " & _
                         "       ifnull(p.wtaxAmount,0) as wtaxAmount, " & _
                         "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                         "       p.lineCurrency, " & _
                         "       p.currencyCode, " & _
                         "       p.wrhse, " & _
                         "       p.invlID as id, " & _
                         "       p.ocrCode, " & _
                         "       p.ocrCode2, " & _
                         "       p.ocrCode3 " & _
                         "From invoicel p " & _
                         "Left Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo")) & "") & "' " & _
                         "       /*and ( " & _
                         "                (ifnull(p.bomID,'0') = 0) " & _
                         "                or " & _
                         "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "           )*/ " & _
                         "Order by p.dtAdded,p.invlID "
        End If
        ' Every total computed below comes from dtTotal, not from the grid's DataTable. dt is
        ' reused just after for the tax-rate lookup.
        dtTotal = oBasePage.GetSQLQuery(strSQL, Session("dbName"))

        ' The tax rate comes from the first line's tax code only. With no lines,
        ' Session("taxrate") keeps whatever an earlier call stored.
        If dtTotal.Rows.Count > 0 Then

            ' The lookup reads the tax code through the lowercase key "taxcode". DataRow column
            ' lookup is case-insensitive, so it finds the taxCode column.
            strSQL = "select rate from taxgroup where code='" & MySqlHelper.EscapeString(dtTotal.Rows(0).Item("taxcode").ToString) & "'"
            dt = oBasePage.GetSQLQuery(strSQL, Session("dbName"))

            ' An unknown tax code stores 0, so ComputeTotalPaymentDue then computes zero tax
            ' rather than failing on a missing rate.
            If dt.Rows.Count > 0 Then
                Session("taxrate") = dt.Rows(0).Item("rate").ToString
            Else
                Session("taxrate") = 0
            End If

        End If

        Dim vTotalBeforeDiscount As Double = 0
        Dim vTaxAmount As Double = 0
        Dim vWtaxAmount As Double = 0
        ' Adds up tax and withholding tax and totals lineTotal across all lines, whatever their
        ' vatinc value.
        For Each row In dtTotal.Rows
            ' taxAmount and wtaxAmount are made 0 by ifnull in the totals query, so CDbl never gets
            ' a DBNull here.
            vTaxAmount = vTaxAmount + CDbl(row("taxAmount"))
            vWtaxAmount = vWtaxAmount + CDbl(row("wtaxAmount"))
            ' Each row overwrites the rate, so the last line's rate is shown, with the six places
            ' that the query's format() keeps.
            txtExchangeRate.Text = FormatNumber(CDbl(row("exchangeRate")), 6)
            ' lineTotal is two-decimal text from MySQL format(). CDbl converts it back to a number
            ' for the running sum.
            If row("vatinc") = "N" Then
                vTotalBeforeDiscount = vTotalBeforeDiscount + CDbl(row("lineTotal"))
            Else
                vTotalBeforeDiscount = vTotalBeforeDiscount + CDbl(row("lineTotal"))
            End If
        Next

        ' The currency box shows the selected currency code. The tax conversion below depends on
        ' the same selection.
        txtDocCurrency.Text = cboCurrency.SelectedValue
        ' The document type is locked whenever any line exists.
        If dtTotal.Rows.Count > 0 Then
            ' Locked in this method only. Nothing here re-enables the dropdown once the lines are
            ' gone.
            cboDocType.Enabled = False
        End If
        txtTotalBeforeDiscount.Text = vTotalBeforeDiscount
        ' A non-PHP currency converts the summed tax and withholding tax by the last line's
        ' exchange rate. Tax 10 at rate 56.5 becomes 565. A blank or PHP currency leaves both sums
        ' as they are.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = vTaxAmount
            txtWtaxAmount.Text = vWtaxAmount
        Else
            If cboCurrency.SelectedValue <> "PHP" Then
                txtTax.Text = CDbl(vTaxAmount * CDbl(txtExchangeRate.Text))
                txtWtaxAmount.Text = CDbl(vWtaxAmount * CDbl(txtExchangeRate.Text))
            Else
                txtTax.Text = vTaxAmount
                txtWtaxAmount.Text = vWtaxAmount
            End If
        End If
        ' The box ends up holding the line total minus tax. For lines summing to 1120 with tax
        ' 120, it becomes 1000. ComputeTotalPaymentDue then computes its own tax from this figure.
        txtTotalBeforeDiscount.Text = CDbl(txtTotalBeforeDiscount.Text) - CDbl(txtTax.Text)
        ComputeTotalPaymentDue()
    End Sub
    ''' <summary>
    ''' Rewrites the summary boxes from text already on the page and computes the payment due. It
    ''' needs Session("taxrate"), cboDefVatInc and txtTotalBeforeDiscount to have been set, normally
    ''' by PopulateItems. The summary figures travel as text: each CDbl here reads back what a
    ''' FormatNumber call wrote earlier.
    ''' </summary>
    Public Sub ComputeTotalPaymentDue()
        ' Each of the three inputs is rewritten as a two-decimal number, and non-numeric text
        ' becomes "0.00". The CDbl calls below therefore always receive parseable text.
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        Dim vDisc As Double
        ' When the default is VAT-inclusive and a discount is entered, the discount is divided by
        ' 1.12 before use. A discount of 112 becomes 100. A zero discount skips the division and
        ' stays 0.
        If cboDefVatInc.SelectedValue = "Y" And Not CDbl(txtDiscount.Text) = 0 Then
            vDisc = CDbl(txtDiscount.Text) / 1.12
        Else
            vDisc = CDbl(txtDiscount.Text)
        End If
        Dim strSQL As String
        Dim oBasePage As New BasePage
        Dim dtSpecialTaxTbl As New DataTable
        ' Checks whether the customer's ECVatGroup is ONREG, VOX or VOZ. The customer code is
        ' escaped before being put into the SQL text. An empty or unknown code returns no rows and
        ' takes the taxed path.
        strSQL = "select ECVatGroup from customer where `code` = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' AND ECVatGroup IN ('ONREG','VOX','VOZ') "
        dtSpecialTaxTbl = oBasePage.GetSQLQuery(strSQL, Session("dbname"))

        ' For those groups tax is zero and the entered discount is used without the division.
        ' Otherwise tax is the total before discount times the session rate over 100: 1000 at rate
        ' 5 gives 50. Tax is always taken on the amount before the discount.
        If dtSpecialTaxTbl.Rows.Count > 0 Then
            txtTax.Text = 0
            vDisc = CDbl(txtDiscount.Text)
        Else
            txtTax.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) * (Session("taxrate") / 100), 2)
        End If

        ' Total due is total before discount, minus the discount, plus tax, plus freight. For
        ' 1000, discount 100, tax 50 and freight 20, it shows 970.00.
        txtTotalPaymentDue.Text = FormatNumber((CDbl(txtTotalBeforeDiscount.Text) - vDisc + CDbl(txtTax.Text)) + CDbl(txtFreight.Text), 2)
    End Sub

End Class
