' Adds one line to the purchase quotation being edited when the save button is clicked. It reads
' the vendor's tax group, computes a tax amount and line totals from the entered price, quantity
' and exchange rate, and inserts rows into PurchaseQuotationl through the BasePage query helpers.
' A Service document writes a single line keyed by the grid's next row number. Any other document
' type first looks up the item's purchasing-to-inventory unit conversion, then writes a
' finished-goods line plus one raw-material line per component of the item's BOM in one INSERT ...
' SELECT. Form and session strings pass through SqlLiteral before going into the SQL text, and the
' handler ends by clearing the entry boxes, calling SaveSession and redirecting to the same URL.
Imports System.Net.Mail
Imports System.Web.UI.WebControls.Image
Imports System.Data
Imports Newtonsoft.Json
Imports System.Web.UI
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports MySql.Data.MySqlClient
Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted MySQL string literal; callers add the
    ''' surrounding quotes themselves. Convert.ToString turns Nothing or DBNull into an empty
    ''' string, so a missing session entry becomes ''.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Reads txtPrice, txtQty and txtExchangeRate as numbers through implicit conversion, so empty
    ''' or non-numeric text there raises a cast error before any row is written; the exchange rate
    ''' is normalized only for non-PHP currencies.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveEdit.Click
        Dim strSQL As String = ""

        Dim conn As New BasePage
        Dim dtSQLResult As New DataTable

        Dim dblPrice As Double = 0.0

        ' For PHP the entered price is taken as is; for other currencies it is multiplied by the
        ' exchange rate, e.g. 10 at a rate of 56 gives 560.
        If cboCurrency.SelectedValue = "PHP" Then
            dblPrice = txtPrice.Text
        Else
            ' A non-numeric or zero rate is reset to 1 in the text box itself, so the later
            ' calculations and the SQL both see 1. The numeric check must come first, because
            ' comparing non-numeric text with 0 would throw.
            If IsNumeric(txtExchangeRate.Text) = False Then
                txtExchangeRate.Text = "1"
            End If
            If txtExchangeRate.Text = 0 Then
                txtExchangeRate.Text = "1"
            End If
            dblPrice = txtPrice.Text * txtExchangeRate.Text
        End If

        ' Defaults that stand when no vendor or item row is found: conversion 1, no discount, no
        ' tax code and zero tax.
        Dim line_conversion As Double = 1.0

        Dim usr_uom As String = ""
        Dim inventory_uom As String = ""

        Dim line_discount As Double = 0
        Dim line_taxCode As String = ""
        Dim line_vatStatus As String = ""
        Dim line_taxRate As Double = 0

        Dim line_taxAmount As Double = 0

        Dim line_currency As String = "PHP"
        Dim line_lineTotalLocal As Double = 0
        Dim line_totalForeign As Double = 0

        Dim dtTax As New DataTable

        ' Reads the vendor's VAT group and its rate. The left join keeps the vendor when the group
        ' has no TaxGroup row, and rate then comes back as '0', which turns tax off below.
        strSQL = "select  ifnull(v.ECVatGroup,'') as ECVatGroup," &
                            "         ifnull(t.name,'L') as taxName," &
                            "         ifnull(v.VatStatus,'') as VatStatus," &
                            "         ifnull(t.rate,'0') as rate From vendor v" &
                            " Left Join TaxGroup T on v.ECVatGroup = T.code" &
                            " where v.code = '" & SqlLiteral(Trim(txtvendorCode.Text)) & "' "

        dtTax = conn.GetSQLQuery(strSQL, Session("dbName"))

        ' If the vendor code matches several rows, the last one wins; if none match, the defaults
        ' stay and no tax is charged.
        For Each dr1 As DataRow In dtTax.Rows
            line_taxCode = dr1.Item("ECVatGroup")
            line_taxRate = dr1.Item("rate")
            line_vatStatus = dr1.Item("VatStatus")
        Next

        If cboDocType.SelectedValue = "Service" Then
            usr_uom = ""
            inventory_uom = ""
            line_conversion = 1
            ' Tax is charged only when the rate is positive and the vendor's VatStatus is L.
            ' Example: price 100, conversion 1, qty 2, discount 0 and rate 12 give (200 - 0) *
            ' 0.12 = 24 tax and a local total of 224.
            If line_taxRate > 0 And line_vatStatus = "L" Then
                line_taxAmount = ((txtPrice.Text * line_conversion * txtQty.Text) - line_discount) * (line_taxRate / 100)
            Else
                line_taxAmount = 0
            End If

            line_lineTotalLocal = (txtPrice.Text * line_conversion * txtQty.Text) - line_discount + line_taxAmount
            ' The foreign total is the local total times the exchange rate, e.g. 224 at a rate of
            ' 1 stays 224.
            line_totalForeign = line_lineTotalLocal * txtExchangeRate.Text

            ' Service lines have no item master, so serno and itemcd both take the grid's current
            ' row count plus one (3 rows shown gives '4'), while transno and lnstatus are left
            ' empty.
            strSQL = "Insert Into PurchaseQuotationl (" &
                 " transno, " &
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
                 " inventoryUOM, " &
                 " ItemsPerUnit, " &
                 " taxCode, " &
                 " taxAmount, " &
                 " lineTotalLocal, " &
                 " lineCurrency, " &
                 " lineTotalForeign, " &
                 " dtAdded " &
                 " ) Values ( " &
                 " '', " &
                 " '" & SqlLiteral(Session("brcode")) & "', " &
                 " '" & SqlLiteral(Session("usercd")) & "', " &
                 " '" & gvList.Rows.Count + 1 & "', " &
                 " '" & gvList.Rows.Count + 1 & "', " &
                 " '" & SqlLiteral(Trim(txtDescription.Text)) & "', " &
                 " '" & CDbl(txtPrice.Text) & "', " &
                 " '" & line_currency & "', " &
                 " '" & CDbl(txtExchangeRate.Text) & "', " &
                 " '" & CDbl(txtQty.Text) & "', " &
                 " '', " &
                 " '" & SqlLiteral(cboWarehouse.SelectedValue) & "', " &
                 " '" & SqlLiteral(Trim(UCase(txtUoM.Text))) & "', " &
                 " '" & line_discount & "', " &
                 " '" & SqlLiteral(inventory_uom) & "', " &
                 " '" & line_conversion & "', " &
                 " '" & SqlLiteral(line_taxCode) & "', " &
                 " '" & line_taxAmount & "', " &
                 " '" & line_lineTotalLocal & "', " &
                 " '" & SqlLiteral(cboCurrency.SelectedValue) & "', " &
                 " '" & line_totalForeign & "', " &
                 " now() " &
                 " ) "

            conn.RunSQL(strSQL, Session("dbName"))
        Else
            Dim dtSQLResult_line As New DataTable
            Dim dtSQLResult_uom As New DataTable
            ' Fetches the item's purchasing and inventory units. When they differ, it also fetches
            ' the baseUomUnit of the first uomconversion row whose base is the inventory unit and
            ' whose alternate is the purchasing unit, falling back to '1' when none exists.
            strSQL = " Select i.purchasingUoM," &
                                    "          i.inventoryUoM," &
                                    "          (Case" &
                                    "            when (i.purchasingUoM <> i.inventoryUoM) " &
                                    "               then ifnull((select baseUomUnit From uomconversion where baseUoMCode = i.inventoryUoM  and altUoMCode = i.purchasingUoM limit 1 ), '1')" &
                                    "            else '1'" &
                                    "          End)  as conversion " &
                                    " From item i" &
                                    " where i.itmcode='" & SqlLiteral(Trim(txtItemCode.Text)) & "' "

            dtSQLResult_uom = conn.GetSQLQuery(strSQL, Session("dbName"))

            ' The VB check repeats the SQL rule after trimming and upper-casing, so units that
            ' differ only by case or spaces, or a blank unit, give a conversion of 1. Example:
            ' purchasing BOX and inventory PC with baseUomUnit 12 give 12. An unknown item code
            ' returns no row, leaving both units blank and the conversion at 1.
            For Each dr In dtSQLResult_uom.Rows
                usr_uom = Trim(UCase(dr.Item("purchasingUoM")))
                inventory_uom = Trim(UCase(dr.Item("inventoryUoM")))

                If Trim(UCase(dr.Item("purchasingUoM"))) <> "" And Trim(UCase(dr.Item("inventoryUoM"))) <> "" Then
                    If Trim(UCase(dr.Item("purchasingUoM"))) <> Trim(UCase(dr.Item("inventoryUoM"))) Then
                        line_conversion = dr.Item("conversion")

                    Else
                        line_conversion = 1.0
                    End If
                Else
                    line_conversion = 1.0
                End If
            Next

            ' Same tax rule as the Service branch, but here the conversion scales the quantity:
            ' price 50, conversion 12, qty 3 and rate 12 give 1800 * 0.12 = 216 tax and a local
            ' total of 2016.
            If line_taxRate > 0 And line_vatStatus = "L" Then
                line_taxAmount = ((txtPrice.Text * line_conversion * txtQty.Text) - line_discount) * (line_taxRate / 100)
            Else
                line_taxAmount = 0
            End If

            line_lineTotalLocal = (txtPrice.Text * line_conversion * txtQty.Text) - line_discount + line_taxAmount
            line_totalForeign = line_lineTotalLocal * txtExchangeRate.Text

            ' isSalesBom and bomID default to 0 when NULL, and with bomID 0 the component SELECT
            ' matches only bomrawmaterials rows stored under bomID '0'. Rows are inserted once per
            ' matching item row, so an item code not found in Item writes nothing, even though
            ' totals were computed.
            strSQL = "select  ifnull(i.isSalesBom,0) as isSalesBom," &
                                 "        ifnull(i.bomID,0) as bomID From Item i where i.itmcode='" & SqlLiteral(Trim(txtItemCode.Text)) & "' "

            dtSQLResult_line = conn.GetSQLQuery(strSQL, Session("dbName"))

            For Each dr In dtSQLResult_line.Rows
                ' The first SELECT builds the FG line, which carries all of the pricing and tax
                ' totals. The second SELECT adds one RM line per BOM component: qty is the ordered
                ' qty times b.qty, and discount, tax and totals are zero. UNION ALL keeps
                ' identical rows, so duplicate components stay separate lines. When the BOM has no
                ' components, only the FG line is written. A component missing from Item still
                ' produces a row, but the columns taken from i are NULL.
                strSQL = "Insert Into PurchaseQuotationl (" &
                                    " transno, " &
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
                                    " inventoryUOM, " &
                                    " ItemsPerUnit, " &
                                    " taxCode, " &
                                    " taxAmount, " &
                                    " lineTotalLocal, " &
                                    " lineCurrency, " &
                                    " lineTotalForeign " &
                                    " ) " &
                                    "   ( " &
                                    "     SELECT " &
                                    "        '', " &
                                    "       '" & SqlLiteral(Session("brcode")) & "', " &
                                    "       '" & SqlLiteral(Session("usercd")) & "', " &
                                    "       '" & SqlLiteral(Trim(txtItemCode.Text)) & "', " &
                                    "       '" & SqlLiteral(Trim(txtItemCode.Text)) & "', " &
                                    "       '" & SqlLiteral(Trim(txtDescription.Text)) & "', " &
                                    "       '" & CDbl(txtPrice.Text) & "', " &
                                    "       '" & line_currency & "', " &
                                    "       '" & CDbl(txtExchangeRate.Text) & "', " &
                                    "       '" & CDbl(txtQty.Text) & "', " &
                                    "       '', " &
                                    "       '" & SqlLiteral(cboWarehouse.SelectedValue) & "', " &
                                    "       '" & SqlLiteral(Trim(UCase(txtUoM.Text))) & "', " &
                                    "       now(), " &
                                    "       '" & SqlLiteral(dr.Item("bomID")) & "', " &
                                    "       'FG', " &
                                    "       '" & line_discount & "', " &
                                    "       '" & SqlLiteral(inventory_uom) & "', " &
                                    "       '" & line_conversion & "', " &
                                    "       '" & SqlLiteral(line_taxCode) & "', " &
                                    "       '" & line_taxAmount & "', " &
                                    "       '" & line_lineTotalLocal & "', " &
                                    "       '" & SqlLiteral(cboCurrency.SelectedValue) & "', " &
                                    "       '" & line_totalForeign & "' " &
                                    "   ) " &
                                    "   UNION ALL " &
                                    "   ( " &
                                    "     SELECT  " &
                                    "       '', " &
                                    "       '" & SqlLiteral(Session("brcode")) & "', " &
                                    "       '" & SqlLiteral(Session("usercd")) & "', " &
                                    "       i.itmcode, " &
                                    "       i.itmcode, " &
                                    "       i.itmnme, " &
                                    "       i.unitprice, " &
                                    "       '" & line_currency & "', " &
                                    "       '" & CDbl(txtExchangeRate.Text) & "', " &
                                    "       (" & CDbl(txtQty.Text) & " * b.qty) , " &
                                    "       '', " &
                                    "       '" & SqlLiteral(cboWarehouse.SelectedValue) & "', " &
                                    "       b.UoM, " &
                                    "       now(), " &
                                    "       '" & SqlLiteral(dr.Item("bomID")) & "', " &
                                    "       'RM', " &
                                    "       '" & 0 & "', " &
                                    "       i.inventoryUOM, " &
                                    "       '" & 1 & "', " &
                                    "       '" & SqlLiteral(line_taxCode) & "', " &
                                    "       0, " &
                                    "       0 , " &
                                    "       '" & SqlLiteral(cboCurrency.SelectedValue) & "', " &
                                    "       0 " &
                                    "     FROM bomrawmaterials b  " &
                                    "     LEFT JOIN Item i on i.itmcode=b.itemcode  " &
                                    "     Where b.bomID = '" & SqlLiteral(dr.Item("bomID")) & "'   " &
                                    "   ) " &
                                    "  "

                conn.RunSQL(strSQL, Session("dbName"))
            Next
        End If
        ' Runs after either branch, including when no item row was found and nothing was inserted.
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""

        ' SaveSession must run before the redirect, because Response.Redirect with a single
        ' argument ends the response and code after it would not execute. Redirecting to the same
        ' URL turns the postback into a fresh GET, so refreshing the page does not resubmit the
        ' click and add the line twice.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri())

    End Sub

End Class
