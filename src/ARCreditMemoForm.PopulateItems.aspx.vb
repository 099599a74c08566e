' Loads the credit memo's lines into the grid and rebuilds the document totals from them.
' PopulateItems picks one of four line queries, by document type (Service or not) and by whether
' Session("transNo") is empty (an unsaved draft of the current user and branch) or names a saved
' document. It splices in the custom line columns, with identifiers quoted by SqlName and values
' passed through SqlText. After binding the grid and setting column visibility, it runs a second
' query ordered newest first. That query gives the tax rate in Session("taxrate") and the sums for
' tax, line totals and withholding-tax bases. It writes these into the form's text boxes before
' calling PopulateWithHoldingTax and, last, ComputeTotalPaymentDue.
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared


Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    ''' <summary>
    ''' Quotes a value as a MySQL identifier by wrapping it in backticks and doubling any backtick
    ''' inside it, so a name such as a`b becomes `a``b` and cannot end the identifier early. Here it
    ''' quotes the custom column names built from aliasID.
    ''' </summary>
    Private Shared Function SqlName(ByVal value As Object) As String
        Return "`" & Convert.ToString(value).Replace("`", "``") & "`"
    End Function

    ''' <summary>
    ''' Fills gvList and the header controls from the stored lines, then derives the tax,
    ''' total-before-discount and withholding-tax figures. Every query is built as text and run
    ''' through BasePage.GetSQLQuery against the database named in Session("dbName").
    ''' </summary>
    Public Sub PopulateItems()
        Dim dt As New DataTable
        Dim bp As New BasePage

        Dim strSQL As String = ""
        Dim strCustomSQL As String = ""
        Dim dtCustom As New DataTable

        ' Every custom field row becomes one select item whose NULLs read as empty text. For
        ' example, aliasID Color gives ifnull(`U_Color`,'') as `U_Color`, with a trailing comma.
        ' The comma is harmless because strCustomSQL is always followed by another column in each
        ' query below. With no custom fields the string stays empty and the queries are unchanged.
        dtCustom = CustomFields(g_TableNameLine)
        For Each r In dtCustom.Rows
            If Trim(strCustomSQL) = "" Then
                strCustomSQL = "ifnull(" & SqlName("U_" & r.Item("aliasID")) & ",'') as " & SqlName("U_" & r.Item("aliasID")) & ","
            Else
                strCustomSQL = strCustomSQL & "ifnull(" & SqlName("U_" & r.Item("aliasID")) & ",'') as " & SqlName("U_" & r.Item("aliasID")) & ","
            End If
        Next

        ' Service lines carry no inventory item, so these two queries do not join Item. They take
        ' the display name from OACT where acctCode equals the line's item code, and they fix
        ' UgpEntry at '-1', itmsgrpcod at 0, manageItemBy at 'None' and noOfSerial at 0.
        If cboDocType.SelectedValue = "Service" Then
            ' An empty transNo means a document not yet saved. Its lines are those with empty
            ' transno and lnstatus that belong to the session's branch and user, so drafts of
            ' different users do not mix. A saved document is read by transNo alone, and its
            ' openQty falls back to qty when NULL. In every query the BOM filter parses as bomID =
            ' 0 or (bomID <> 0 and bomClass = 'FG'). This keeps plain lines and finished-good
            ' headers and hides component lines. lineTotal is the local total when lineCurrency is
            ' PHP and the foreign total otherwise, sent back as two-decimal text.
            If Session("transNo") = "" Then
                'new
                strSQL = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                            "       p.itemnm, " & _
                            "       p.qty, " & _
                            "       p.qty as openQty, " & _
                            "       ifnull(p.UoMCode,'') as UoMCode, " & _
                            "       '-1' as UgpEntry, " & _
                            "       0 as itmsgrpcod, " & _
                            "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                            "       ifnull(p.bomID,'0') as bomID, " & _
                            "       ifnull(p.bomClass,'') as bomClass, " & _
                            "       ifnull(p.wTax,'N') as wTax, " & _
                            "       ifnull(p.vatinc,'N') as vatinc, " & _
                            "       p.discount, " & _
                            "       ifnull(p.discountamount,0) as discountamount, " & _
                            "       p.inventoryUoM, " & _
                            "       p.ItemsPerUnit, " & _
                            strCustomSQL & _
                            "       p.taxCode, " & _
                            "       p.taxAmount, " & _
                            "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                            "       p.lineCurrency, " & _
                            "       p.currencyCode, " & _
                            "       p.wrhse, " & _
                            "       p.invlID as id, " & _
                            "       'None' as manageItemBy, " & _
                            "       0 as noOfSerial, " & _
                            "       ifnull(ocrCode,'') as ocrCode, " & _
                            "       ifnull(ocrCode2, '') as ocrCode2, " & _
                            "       ifnull(ocrCode3,'') as ocrCode3, " & _
                            "       ifnull(ocrCode4,'') as ocrCode4, " & _
                            "       ifnull(ocrCode5,'') as ocrCode5 " & _
                      "From arcreditmemol p " & _
                      "where p.transno=''" & _
                      "        and p.lnstatus=''" & _
                      "        and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                      "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.dtAdded  "
            Else
                'view,edit
                strSQL = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                            "       p.itemnm, " & _
                            "       p.qty, " & _
                            "       ifnull(p.openQty,p.qty) as openQty, " & _
                            "       ifnull(p.UoMCode,'') as UoMCode, " & _
                            "       '-1' as UgpEntry, " & _
                            strCustomSQL & _
                            "       0 as itmsgrpcod, " & _
                            "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                            "       ifnull(p.bomID,'0') as bomID, " & _
                            "       ifnull(p.bomClass,'') as bomClass, " & _
                            "       ifnull(p.wTax,'N') as wTax, " & _
                            "       ifnull(p.vatinc,'N') as vatinc, " & _
                            "       p.discount, " & _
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
                            "       'None' as manageItemBy, " & _
                            "       0 as noOfSerial, " & _
                            "       ifnull(ocrCode,'') as ocrCode, " & _
                            "       ifnull(ocrCode2, '') as ocrCode2, " & _
                            "       ifnull(ocrCode3,'') as ocrCode3, " & _
                            "       ifnull(ocrCode4,'') as ocrCode4, " & _
                            "       ifnull(ocrCode5,'') as ocrCode5 " & _
                        "From arcreditmemol p " & _
                        "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                        "       and ( " & _
                        "                (ifnull(p.bomID,'0') = 0) " & _
                        "                or " & _
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "           ) " & _
                        "Order by p.dtAdded  "
            End If

        Else
            ' Item lines left-join Item on item code, so a line whose code has no Item row still
            ' appears, with UgpEntry '-1', itmsgrpcod 0 and manageItemBy 'None'. For items managed
            ' by anything other than None, noOfSerial sums the qty of active serialtrans rows from
            ' module ARCM for that item, this transNo and this user, or 0 when there are none. For
            ' a new document the transNo compared is empty, so serial rows recorded before saving
            ' are counted.
            If Session("transNo") = "" Then
                'new
                strSQL = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       p.itemnm as name, " & _
                            "       p.itemnm, " & _
                            strCustomSQL & _
                            "       p.qty, " & _
                            "       p.qty as openQty, " & _
                            "       ifnull(p.UoMCode,'') as UoMCode, " & _
                            "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                            "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                            "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                            "       ifnull(p.bomID,'0') as bomID, " & _
                            "       ifnull(p.bomClass,'') as bomClass, " & _
                            "       ifnull(p.wTax,'N') as wTax, " & _
                            "       ifnull(p.vatinc,'N') as vatinc, " & _
                            "       p.discount, " & _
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
                            "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                            "       (Case Ifnull(i.manageItemBy,'None') " & _
                            "           When 'None' then 0 " & _
                            "           Else Ifnull(( " & _
                            "                       Select sum(qty)  " & _
                            "                        From serialtrans  " & _
                            "                         where itemcode = p.itemcd " & _
                            "                               and isActive = '1' " & _
                            "                               and fromModule = 'ARCM' " & _
                            "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                            "                               and addedByUser = '" & SqlText(Trim(Session("usercd"))) & "' " & _
                            "                      ),0) " & _
                            "       End) as noOfSerial, " & _
                            "       ifnull(ocrCode,'') as ocrCode, " & _
                            "       ifnull(ocrCode2, '') as ocrCode2, " & _
                            "       ifnull(ocrCode3,'') as ocrCode3, " & _
                            "       ifnull(ocrCode4,'') as ocrCode4, " & _
                            "       ifnull(ocrCode5,'') as ocrCode5 " & _
                      "From arcreditmemol p " & _
                      "Left Join Item I on p.itemcd = I.itmcode " & _
                      "where p.transno=''" & _
                      "        and p.lnstatus=''" & _
                      "        and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                      "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.dtAdded  "
            Else
                'view,edit
                strSQL = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       p.itemnm as name, " & _
                            "       p.itemnm, " & _
                            "       p.qty, " & _
                            "       ifnull(p.openQty,p.qty) as openQty, " & _
                            "       ifnull(p.UoMCode,'') as UoMCode, " & _
                            strCustomSQL & _
                            "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                            "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                            "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                            "       ifnull(p.bomID,'0') as bomID, " & _
                            "       ifnull(p.bomClass,'') as bomClass, " & _
                            "       ifnull(p.wTax,'N') as wTax, " & _
                            "       ifnull(p.vatinc,'N') as vatinc, " & _
                            "       p.discount, " & _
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
                            "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                            "       (Case Ifnull(i.manageItemBy,'None') " & _
                            "           When 'None' then 0 " & _
                            "           Else Ifnull(( " & _
                            "                       Select sum(qty)  " & _
                            "                        From serialtrans  " & _
                            "                         where itemcode = p.itemcd " & _
                            "                               and isActive = '1' " & _
                            "                               and fromModule = 'ARCM' " & _
                            "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                            "                               and addedByUser = '" & SqlText(Trim(Session("usercd"))) & "' " & _
                            "                      ),0) " & _
                            "       End) as noOfSerial, " & _
                            "       ifnull(ocrCode,'') as ocrCode, " & _
                            "       ifnull(ocrCode2, '') as ocrCode2, " & _
                            "       ifnull(ocrCode3,'') as ocrCode3, " & _
                            "       ifnull(ocrCode4,'') as ocrCode4, " & _
                            "       ifnull(ocrCode5,'') as ocrCode5 " & _
                        "From arcreditmemol p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                        "       and ( " & _
                        "                (ifnull(p.bomID,'0') = 0) " & _
                        "                or " & _
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "           ) " & _
                        "Order by p.dtAdded  "
            End If
        End If

        ' The grid's rows come in dtAdded order, oldest first. This is the reverse of the tax
        ' query further down.
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))


        gvList.DataSource = dt
        gvList.DataBind()

        ' The oldest line sets the warehouse and VAT-inclusive defaults. With no lines the
        ' dropdowns keep whatever they held.
        If dt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dt.Rows(0).Item("wrhse").ToString
            cboDefVatInc.SelectedValue = dt.Rows(0).Item("vatinc").ToString
        End If

        ' The add-item button shows only while the document is unsaved. Column 13 is set again by
        ' the document-type block just below, so its final visibility follows the document type,
        ' not transNo.
        If Session("transNo") = "" Then
            gvList.Columns(13).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(13).Visible = False
            btnAddItem.Visible = False
        End If
        ' Service documents show column 2 and hide columns 4 to 7, 13 and 17. Other types do the
        ' reverse. The indexes are positions in gvList's column collection, so reordering the
        ' grid's columns changes what these lines hide.
        If cboDocType.SelectedValue = "Service" Then
            gvList.Columns(2).Visible = True
            gvList.Columns(4).Visible = False
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            gvList.Columns(7).Visible = False
            gvList.Columns(13).Visible = False
            gvList.Columns(17).Visible = False
        Else
            gvList.Columns(2).Visible = False
            gvList.Columns(4).Visible = True
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = True
            gvList.Columns(7).Visible = True
            gvList.Columns(13).Visible = True
            gvList.Columns(17).Visible = True

        End If


        'For tax rate
        Dim dtTax As New DataTable
        ' This second query reads the same set of lines with the same filters as the grid query.
        ' It orders them newest first, formats exchangeRate to six decimals and adds wtaxAmount.
        ' Its rows feed only the tax rate and the totals, never the grid.
        If Session("transNo") = "" Then
            strSQL = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       p.itemnm, " & _
                            "       p.qty, " & _
                            "       p.qty as openQty, " & _
                            "       ifnull(p.UoMCode,'') as UoMCode, " & _
                            "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                            "       ifnull(p.bomID,'0') as bomID, " & _
                            "       ifnull(p.bomClass,'') as bomClass, " & _
                            "       p.discount, " & _
                            "       ifnull(p.discountamount,0) as discountamount, " & _
                            "       p.inventoryUoM, " & _
                            "       p.ItemsPerUnit, " & _
                            "       p.taxCode, " & _
                            "       p.taxAmount, " & _
                            strCustomSQL & _
                            "       ifnull(p.wTax,'N') as wTax, " & _
                            "       ifnull(p.vatinc,'N') as vatinc, " & _
                            "       ifnull(p.wtaxAmount,0) as wtaxAmount, " & _
                            "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                            "       p.lineCurrency, " & _
                            "       p.currencyCode, " & _
                            "       p.wrhse, " & _
                            "       p.invlID as id " & _
                      "From arcreditmemol p " & _
                      "Left Join Item I on p.itemcd = I.itmcode " & _
                      "where p.transno=''" & _
                      "        and p.lnstatus=''" & _
                      "        and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                      "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.dtAdded desc "
        Else
            ' lineTotal and uprice come back as text from MySQL format(...,2),
            ' rounded to two decimals with thousands separators. For example 1234.5 becomes
            ' "1,234.50". exchangeRate is formatted the same way but with six decimals.
            strSQL = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       p.itemnm, " & _
                            "       p.qty, " & _
                            "       p.qty as openQty, " & _
                            "       ifnull(p.UoMCode,'') as UoMCode, " & _
                            "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                            "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                            "       ifnull(p.bomID,'0') as bomID, " & _
                            "       ifnull(p.bomClass,'') as bomClass, " & _
                            "       p.discount, " & _
                            "       ifnull(p.discountamount,0) as discountamount, " & _
                            "       p.inventoryUoM, " & _
                            "       p.ItemsPerUnit, " & _
                            strCustomSQL & _
                            "       p.taxCode, " & _
                            "       p.taxAmount, " & _
                            "       ifnull(p.wTax,'N') as wTax, " & _
                            "       ifnull(p.vatinc,'N') as vatinc, " & _
                            "       ifnull(p.wtaxAmount,0) as wtaxAmount, " & _
                            "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                            "       p.lineCurrency, " & _
                            "       p.currencyCode, " & _
                            "       p.wrhse, " & _
                            "       p.invlID as id " & _
                        "From arcreditmemol p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                        "       and ( " & _
                        "                (ifnull(p.bomID,'0') = 0) " & _
                        "                or " & _
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "           ) " & _
                        "Order by p.dtAdded desc "
        End If
        ' Row 0 of dtTax is the most recently added line, so its taxcode decides the tax rate.
        dtTax = bp.GetSQLQuery(strSQL, Session("dbName"))

        ' With no lines Session("taxrate") is left as it was. With a taxcode that matches no
        ' taxgroup row it becomes 0. Otherwise it holds the rate as text.
        If dtTax.Rows.Count > 0 Then
            strSQL = "select rate from taxgroup where code='" & SqlText(dtTax.Rows(0).Item("taxcode")) & "'"
            ' Reusing dt is harmless here because gvList was already bound to the earlier result.
            dt = bp.GetSQLQuery(strSQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                Session("taxrate") = dt.Rows(0).Item("rate").ToString
            Else
                Session("taxrate") = 0
            End If
        End If

        ' These accumulators are Doubles because the query returns uprice, lineTotal and
        ' exchangeRate as formatted text, which CDbl converts back to numbers in the loop.
        Dim totLineTotal As Double = 0
        Dim tottaxAmount As Double = 0
        Dim totWTaxAmount As Double = 0
        Dim totWTaxLiableG As Double = 0
        Dim totWTaxLiableNet As Double = 0
        ' Each iteration overwrites txtExchangeRate. After the loop it holds the rate of the last
        ' row, which under the descending order is the oldest line.
        For Each r In dtTax.Rows
            tottaxAmount = tottaxAmount + CDbl(r.Item("taxAmount"))
            txtExchangeRate.Text = FormatNumber(CDbl(r.Item("exchangeRate")), 6)
            ' Every line's lineTotal adds to totLineTotal, whatever its vatinc flag.
            If r.Item("vatinc") = "N" Then
                totLineTotal = totLineTotal + CDbl(r.Item("lineTotal"))
            Else
                totLineTotal = totLineTotal + CDbl(r.Item("lineTotal"))
            End If
            ' The query returns the rate with six decimals, matching the six-place display.
            txtExchangeRate.Text = FormatNumber(CDbl(r.Item("exchangeRate")), 6)
            ' Only lines flagged wTax = Y count toward the withholding-tax bases. The discounted
            ' amount is uprice × qty × (1 − discount/100). When the price includes VAT, the gross
            ' base is that amount and the net base subtracts taxAmount. Otherwise the net base is
            ' that amount and the gross base adds taxAmount. Example: uprice 100, qty 2, discount
            ' 10 gives 180. With vatinc Y and taxAmount 19.29, gross is 180 and net is 160.71.
            ' With vatinc N and taxAmount 21.60, gross is 201.60 and net is 180.
            If r.Item("wTax") = "Y" Then
                If r.Item("vatinc") = "Y" Then
                    totWTaxLiableG = totWTaxLiableG + (CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) - CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) * (CDbl(r.Item("discount")) / 100))
                    totWTaxLiableNet = totWTaxLiableNet + (CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) - CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) * (CDbl(r.Item("discount")) / 100) - CDbl(r.Item("taxAmount")))
                Else
                    totWTaxLiableG = totWTaxLiableG + (CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) - CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) * (CDbl(r.Item("discount")) / 100) + CDbl(r.Item("taxAmount")))
                    totWTaxLiableNet = totWTaxLiableNet + (CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) - CDbl(r.Item("uprice")) * CDbl(r.Item("qty")) * (CDbl(r.Item("discount")) / 100))
                End If
            End If
        Next

        ' The read-only document currency copies the currency dropdown's value.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' The document type is locked whenever any line exists.
        If dtTax.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        ' The Double totals are assigned straight to the text boxes, so they appear without fixed
        ' decimal formatting. PopulateWithHoldingTax is called only after both liable amounts are
        ' written.
        txtWTaxLiableGross.Text = totWTaxLiableG
        txtWTaxLiableNet.Text = totWTaxLiableNet
        PopulateWithHoldingTax()
        txtTotalBeforeDiscount.Text = totLineTotal

        ' Total tax is converted with the exchange rate only when a currency other than PHP is
        ' selected. With no currency or PHP it is used as summed. Example: tax 12 at rate 56.5
        ' becomes 678. With no lines, txtExchangeRate keeps its earlier value.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = tottaxAmount
        Else
            If cboCurrency.SelectedValue <> "PHP" Then
                txtTax.Text = tottaxAmount * CDbl(txtExchangeRate.Text)
            Else
                txtTax.Text = tottaxAmount
            End If
        End If

        ' The displayed total before discount is the sum of line totals minus the displayed tax.
        ' For example, 1120 minus 120 gives 1000. This mixes units when the tax was converted on
        ' the line above. ComputeTotalPaymentDue runs last, after every total box on the form has
        ' been written.
        txtTotalBeforeDiscount.Text = CDbl(txtTotalBeforeDiscount.Text) - CDbl(txtTax.Text)
        ComputeTotalPaymentDue()
    End Sub

End Class
