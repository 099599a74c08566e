' Loads a purchase request's line items into the grid and derives the document totals shown in the
' footer text boxes. PopulateItems runs one query to fill the grid and a second, narrower one
' whose rows are summed into quantity, amount and tax. When Session("transNo") is empty, both read
' the current user's unsaved lines in the current branch; otherwise they read the lines of that
' saved transaction. The totals are written to the text boxes, and ComputeTotalPaymentDue then
' rounds those boxes to two decimals and derives the amount due from them. The sort direction
' lives in the page's SortDirection property and flips on every sorted call.
Imports BeldeTix.GlobalCls
Imports TELRIVAN.QCommon
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Passing Nothing binds rows in query order, newest first. Passing a column name sorts by that
    ''' column in a direction that alternates on each call.
    ''' </summary>
    Public Sub PopulateItems(Optional ByVal sortExpression As String = Nothing)

        Dim dt As New DataTable
        Dim dtLine As DataTable
        Dim loadSQL As String = ""
        Dim fieldString As String = ""
        Dim totAmount As Double
        Dim totQty As Double
        Dim totTax As Double
        Dim gb As New BasePage

        Dim dtUDF As New DataTable
        ' Each row of the custom field table for the line table names one user-defined column, U_
        ' plus its aliasID, which is added to the queries below.
        dtUDF = CustomFields(g_TableNameLine)

        For Each drRow As DataRow In dtUDF.Rows

            ' Each entry ends with a comma because a fixed column always follows it in the SQL.
            ' For example, aliasIDs A and B give "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,".
            If Trim(fieldString) = "" Then
                fieldString = "ifnull(U_" & drRow("aliasID") & ",'') as U_" & drRow("aliasID") & ","
            Else
                fieldString = fieldString & "ifnull(U_" & drRow("aliasID") & ",'') as U_" & drRow("aliasID") & ","
            End If

        Next

        ' An empty transNo means the lines are not yet attached to a transaction, so they are
        ' found by the empty transno and lnstatus plus the session's branch and user.
        If Session("transNo") = "" Then

            ' Here openqty is just qty. The bomID filter keeps plain items (bomID 0) and, of BOM
            ' lines, only those whose bomClass is FG. Because AND binds tighter than OR, this
            ' reads as "bomID = 0, or (bomID <> 0 and bomClass = FG)". lineTotal takes the local
            ' total for PHP lines and the foreign total for others.
            loadSQL = "select p.serNo, " & _
                       "       p.itemcd, " & _
                       "       p.itemnm, " & _
                       "       p.qty, " & _
                       "       p.qty as openqty, " & _
                       "       ifnull(p.UoMCode,'') as UoMCode, " & _
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                       "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                       "       ifnull(p.bomID,'0') as bomID, " & _
                       "       ifnull(p.bomClass,'') as bomClass, " & _
                       "       p.discount, " & _
                       "       p.inventoryUoM, " & _
                       "       p.ItemsPerUnit, " & _
                       "       p.taxCode, " & fieldString & _
                       "       p.taxAmount, " & _
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                       "       p.lineCurrency, " & _
                       "       p.currencyCode, " & _
                       "       p.wrhse, " & _
                       "       p.lineID, " & _
                       "       ifnull(ocrCode,'') as ocrCode, " & _
                       "       ifnull(ocrCode2,'') as ocrCode2, " & _
                       "       ifnull(ocrCode3,'') as ocrCode3, " & _
                       "       ifnull(ocrCode4,'') as ocrCode4, " & _
                       "       ifnull(ocrCode5,'') as ocrCode5 " & _
                       "From purchaseRequestl p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
                       "       and p.lnstatus='' " & _
                       "       and p.brcode='" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" & _
                       "       and p.usercd='" & MySqlHelper.EscapeString(Session("usercd") & "") & "' " & _
                       "       and ( " & _
                       "                (ifnull(p.bomID,'0') = 0) " & _
                       "                or " & _
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                       "           ) " & _
                       "Order by p.dtAdded desc "

        Else

            ' For a saved transaction, the lines are selected by transno alone, with no branch or
            ' user filter, and openQty is read from its own column with NULL shown as 0.
            loadSQL = "select p.serNo, " & _
                      "       p.itemcd, " & _
                      "       p.itemnm, " & _
                      "       p.qty, " & _
                      "       ifnull(p.openQty,0) as openQty, " & _
                      "       ifnull(p.UoMCode,'') as UoMCode, " & _
                      "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                      "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                      "       ifnull(p.bomID,'0') as bomID, " & _
                      "       ifnull(p.bomClass,'') as bomClass, " & fieldString & _
                      "       p.discount, " & _
                      "       p.inventoryUoM, " & _
                      "       p.ItemsPerUnit, " & _
                      "       p.taxCode, " & _
                      "       p.taxAmount, " & _
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                      "       p.lineCurrency, " & _
                      "       p.currencyCode, " & _
                      "       p.wrhse, " & _
                      "       p.lineID, " & _
                      "       ifnull(ocrCode,'') as ocrCode, " & _
                      "       ifnull(ocrCode2,'') as ocrCode2, " & _
                      "       ifnull(ocrCode3,'') as ocrCode3, " & _
                      "       ifnull(ocrCode4,'') as ocrCode4, " & _
                      "       ifnull(ocrCode5,'') as ocrCode5 " & _
                      "From purchaseRequestl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(Session("transNo") & "") & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.dtAdded desc "

        End If

        ' dt feeds only the grid and the check that locks the document type. The totals come from
        ' dtLine below.
        dt = gb.GetSQLQuery(loadSQL, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()

            ' Any value other than "ASC", including an unset one, becomes "ASC", so successive
            ' sorted calls alternate ASC, DESC, ASC.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")

            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView

        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()

        ' Column 13 and the Add Item button are shown only for unsaved lines. A saved
        ' transaction's lines cannot be added to from here.
        If Session("transNo") = "" Then
            gvList.Columns(13).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(13).Visible = False
            btnAddItem.Visible = False
        End If

        dtLine = New DataTable

        ' The second query uses the same filters as the grid query, so it sums the same lines. It
        ' also reads the custom fields but leaves out lineID and the ocrCode columns.
        If Session("transNo") = "" Then

            loadSQL = "select p.serNo, " & _
                       "       p.itemcd, " & _
                       "       p.itemnm, " & _
                       "       p.qty, " & _
                       "       p.qty as openQty, " & _
                       "       ifnull(p.UoMCode,'') as UoMCode, " & _
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                       "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                       "       ifnull(p.bomID,'0') as bomID, " & _
                       "       ifnull(p.bomClass,'') as bomClass, " & _
                       "       /*ifnull(p.vatinc,'N') as vatinc, */ " & _
                       "       p.discount, " & _
                       "       p.inventoryUoM, " & _
                       "       p.ItemsPerUnit, " & _
                       fieldString & _
                       "       p.taxCode, " & _
                       "       p.taxAmount, " & _
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                       "       p.lineCurrency, " & _
                       "       p.currencyCode, " & _
                       "       p.wrhse " & _
                       "From purchaseRequestl p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
                       "       and p.lnstatus='' " & _
                       "       and p.brcode='" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" & _
                       "       and p.usercd='" & MySqlHelper.EscapeString(Session("usercd") & "") & "' " & _
                       "       and ( " & _
                       "                (ifnull(p.bomID,'0') = 0) " & _
                       "                or " & _
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                       "           ) " & _
                       "Order by p.dtAdded desc "

        Else

            loadSQL = "select p.serNo, " & _
                      "       p.itemcd, " & _
                      "       p.itemnm, " & _
                      "       p.qty, " & _
                      "       ifnull(p.openQty,0) as openQty, " & _
                      "       ifnull(p.UoMCode,'') as UoMCode, " & _
                      "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                      "       format(ifnull(p.unitPrice,0),6) as uprice, " & fieldString & _
                      "       ifnull(p.bomID,'0') as bomID, " & _
                      "       ifnull(p.bomClass,'') as bomClass, " & _
                      "       /*ifnull(p.vatinc,'N') as vatinc, */ " & _
                      "       p.discount, " & _
                      "       p.inventoryUoM, " & _
                      "       p.ItemsPerUnit, " & _
                      "       p.taxCode, " & _
                      "       p.taxAmount, " & _
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                      "       p.lineCurrency, " & _
                      "       p.currencyCode, " & _
                      "       p.wrhse, " & _
                      "       p.lineID " & _
                      "From purchaseRequestl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(Session("transNo") & "") & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.dtAdded desc "

        End If

        dtLine = gb.GetSQLQuery(loadSQL, Session("dbName"))

        ' The totals are reset before summing, and they are not read again until the loop ends.
        totAmount = 0
        totQty = 0
        totTax = 0

        For Each drRow As DataRow In dtLine.Rows
            ' The total sums qty times unit price for each line. For example, 2 at 10 and 1 at 5
            ' give 25.
            totAmount = totAmount + (CDbl(drRow("qty")) * CDbl(drRow("uprice")))
            totQty = totQty + CDbl(drRow("qty"))
            ' A NULL taxAmount adds 0, so lines without tax still count towards amount and
            ' quantity.
            totTax = totTax + If(IsDBNull(drRow("taxAmount")), 0, CDbl(drRow("taxAmount")))
        Next

        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' Once any line exists, the document type can no longer be changed.
        If dt.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        ' The raw sum goes into the box unrounded. ComputeTotalPaymentDue formats it to two
        ' decimals.
        txtTotalBeforeDiscount.Text = totAmount

        ' Tax is converted only when a currency other than PHP is selected: a total tax of 10 at
        ' an exchange rate of 56 shows as 560. An empty selection and PHP both leave it unchanged.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = totTax
        ElseIf cboCurrency.SelectedValue <> "PHP" Then
            txtTax.Text = (totTax * txtExchangeRate.Text)
        Else
            txtTax.Text = totTax
        End If

        ComputeTotalPaymentDue()


    End Sub

    ''' <summary>
    ''' Every amount box is normalised before the sum: a numeric value is formatted to two decimals
    ''' and anything else is replaced by "0.00". This way the CDbl calls in the final line always
    ''' get numbers.
    ''' </summary>
    Public Sub ComputeTotalPaymentDue()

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

        If IsNumeric(txtTax.Text) = True Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)
        Else
            txtTax.Text = "0.00"
        End If

        ' Due equals total plus freight plus tax minus discount. For example, 100.00 + 10.00 +
        ' 12.00 - 5.00 gives 117.00.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)

    End Sub

End Class
