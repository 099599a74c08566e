' Copies a chosen delivery into the return being drafted on this page. When a delivery is picked
' in the copy-from grid, the handler reads that delivery's open lines. For each line it inserts a
' return line and copies the line's serial records onto it. It then reads the delivery header and
' its custom fields to fill the page controls, saves session state and reloads the page. Return
' rows are written with an empty transaction number and point back to their source through
' basedFrom 'DEL', the delivery number and the delivery line id.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

   ''' <summary>
   ''' Fires when a row of gvCopyFrom is selected. Each selection inserts a new set of return lines
   ''' and serials, so picking the same delivery twice adds its lines twice.
   ''' </summary>
   Protected Sub OnSelectedCopyFromIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim Str As String = ""
        Dim oBase As New BasePage
        Dim dt As New DataTable
        Dim dt2 As New DataTable

      'udf
      Dim dtUDF As New DataTable
      ' Builds one column fragment per custom field for the header query. For example, aliasIDs
      ' Color and Size give "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,". The
      ' trailing comma is needed because the fragment is spliced in just before salesPerson. With
      ' no custom fields the fragment stays empty.
      dtUDF = CustomFields(g_TableName)
      Dim strUDF As String = ""
      For Each r As DataRow In dtUDF.Rows
         If Trim(strUDF) = "" Then
            strUDF = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
         Else
            strUDF &= "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
         End If
      Next

        ' The delivery number comes from the first cell of the selected grid row. It is escaped
        ' once here and reused in every query below.
        Dim strTransNo As String = gvCopyFrom.SelectedRow.Cells(0).Text
        Dim strTransNoSql As String = SqlText(strTransNo)

        ' Only lines with open quantity left are copied, in the order they were added. Item is
        ' left-joined, so a line whose item is missing still comes back, with isSalesBom 0. The
        ' bom and ocr columns are defaulted to 0 or '' so the insert below never receives DBNull.
        Str = "select p.dellID, " & _
              "       p.serNo, " & _
              "       p.itemcd, " & _
              "       p.itemnm, " & _
              "       p.openqty, " & _
              "       p.uomCode, " & _
              "       p.unitprice, " & _
              "       p.currencyCode, " & _
              "       p.exchangeRate, " & _
              "       p.qty, " & _
              "       p.openqty, " & _
              "       p.lnstatus, " & _
              "       p.wrhse, " & _
              "       p.UoMCode, " & _
              "       p.discount, " & _
              "       p.inventoryUOM, " & _
              "       p.ItemsPerUnit, " & _
              "       p.taxCode, " & _
              "       p.taxAmount, " & _
              "       p.lineTotalLocal, " & _
              "       p.lineCurrency, " & _
              "       p.lineTotalForeign, " & _
              "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
              "       ifnull(p.bomID,0) as bomID, " & _
              "       ifnull(p.bomClass,'') as bomClass, " & _
              "       ifnull(ocrCode,'') as ocrCode, " & _
              "       ifnull(ocrCode2,'') as ocrCode2, " & _
              "       ifnull(ocrCode3,'') as ocrCode3, " & _
              "       ifnull(ocrCode4,'') as ocrCode4, " & _
              "       ifnull(ocrCode5,'') as ocrCode5 " & _
              "From deliveryl p " & _
              "Left Join Item I on p.itemcd = I.itmcode " & _
              "where p.transno='" & strTransNoSql & "' " & _
              "and p.openqty > 0 " & _
              "Order by p.dtAdded "

        ' The outer For Each takes this table's rows once, so reassigning dt2 to the serial query
        ' inside the loop does not change which delivery lines are walked.
        dt2 = oBase.GetSQLQuery(Str, Session("dbName"))

        'detail
        For Each r As DataRow In dt2.Rows
            ' Each return line takes the delivery line's open quantity as its qty and repeats the
            ' item code in serno. transno and lnstatus are left empty. basedFrom 'DEL',
            ' basedTransNo and basedLineID (the delivery line's dellID) record where the line came
            ' from.
            Str = "Insert Into returnl ( " & _
                  "transno, " & _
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
                  " basedFrom, " & _
                  " basedTransNo, " & _
                  " basedLineID, " & _
                  " bomID, " & _
                  " bomClass, " & _
                  " ocrCode, " & _
                  " ocrCode2, " & _
                  " ocrCode3, " & _
                  " ocrCode4, " & _
                  " ocrCode5 " & _
                  " ) Values ( " & _
                  " '', " & _
                  " '" & Session("brcode") & "', " & _
                  " '" & Session("usercd") & "', " & _
                  " '" & SqlText(Trim(r.Item("itemcd"))) & "', " & _
                  " '" & SqlText(Trim(r.Item("itemcd"))) & "', " & _
                  " '" & SqlText(Trim(r.Item("itemnm"))) & "', " & _
                  " '" & CDbl(r.Item("unitprice")) & "', " & _
                  " '" & SqlText(r.Item("currencyCode")) & "', " & _
                  " '" & CDbl(r.Item("exchangeRate")) & "', " & _
                  " '" & CDbl(r.Item("openqty")) & "', " & _
                  " '', " & _
                  " '" & SqlText(r.Item("wrhse")) & "', " & _
                  " '" & SqlText(r.Item("UoMCode")) & "', " & _
                  " '" & SqlText(r.Item("discount")) & "', " & _
                  " '" & SqlText(r.Item("inventoryUOM")) & "', " & _
                  " '" & SqlText(r.Item("ItemsPerUnit")) & "', " & _
                  " '" & SqlText(r.Item("taxCode")) & "', " & _
                  " '" & SqlText(r.Item("taxAmount")) & "', " & _
                  " '" & SqlText(r.Item("lineTotalLocal")) & "', " & _
                  " '" & SqlText(r.Item("lineCurrency")) & "', " & _
                  " '" & SqlText(r.Item("lineTotalForeign")) & "', " & _
                  " 'DEL', " & _
                  " '" & strTransNoSql & "', " & _
                  " '" & SqlText(r.Item("dellID")) & "', " & _
                  " '" & SqlText(r.Item("bomID")) & "', " & _
                  " '" & SqlText(r.Item("bomClass")) & "', " & _
                  " '" & SqlText(r.Item("ocrCode")) & "', " & _
                  " '" & SqlText(r.Item("ocrCode2")) & "', " & _
                  " '" & SqlText(r.Item("ocrCode3")) & "', " & _
                  " '" & SqlText(r.Item("ocrCode4")) & "', " & _
                  " '" & SqlText(r.Item("ocrCode5")) & "' " & _
                  " ) "
            ' The insert is not run on its own here. It runs in the batch with LAST_INSERT_ID
            ' below.
            Dim insertQuery As String = Str

         'detail serialtrans
         Dim intLID As Double = 0

         'get new LID
         Dim dtLID As New DataTable
         ' The new return line's id is read with LAST_INSERT_ID() in the same batch as the insert,
         ' so it comes from the same connection. The serials below are tied to it.
         Str = insertQuery & "; Select LAST_INSERT_ID() as dellID"
         dtLID = oBase.GetSQLQuery(Str, Session("dbName"))
         ' The batch yields a single id row. If several rows came back, the last one would win.
         For Each r2 As DataRow In dtLID.Rows
            intLID = r2.Item("dellID")
         Next

         ' Reads the serials recorded against this delivery line (LID equals the delivery's
         ' dellID). A serial is kept only when OSRI has it in the line's warehouse. The quantity
         ' on the delivery serial becomes both remqty and qty of the copy.
         Str = "select O.serialNo, " & _
             "       O.itemcode, " & _
             "       p.qty AS remQty " & _
             "From serialtrans p " & _
             "JOIN OSRI O on O.serialNo = P.serialNo and p.itemCode = O.itemCode " & _
             "where p.transno='" & strTransNoSql & "' " & _
             "      and p.LID = '" & SqlText(r.Item("dellID")) & "' " & _
             "      and O.warehouseCode = '" & SqlText(r.Item("wrhse")) & "' " & _
             "Order by p.dtAdded "
         dt2 = oBase.GetSQLQuery(Str, Session("dbName"))

         ' Each copied serial is attached to the new return line id with fromModule 'RETURN', an
         ' empty transNo and the current user. If the delivery line has no serials in that
         ' warehouse, nothing is inserted.
         For Each r2 As DataRow In dt2.Rows
            Str = "Insert Into serialtrans ( " & _
                  "LID, " & _
                  " fromModule, " & _
                  " transNo, " & _
                  " itemcode, " & _
                  " serialNo, " & _
                  " remqty, " & _
                  " qty, " & _
                  " addedByuser, " & _
                  " dtAdded, " & _
                  " isActive " & _
                  " ) Values ( " & _
                  " '" & intLID & "', " & _
                  " 'RETURN', " & _
                  " '', " & _
                  " '" & SqlText(Trim(r2.Item("itemcode"))) & "', " & _
                  " '" & SqlText(Trim(r2.Item("serialNo"))) & "', " & _
                  " '" & CDbl(r2.Item("remQty")) & "', " & _
                  " '" & CDbl(r2.Item("remQty")) & "', " & _
                  " '" & Session("usercd") & "', " & _
                  " now(), " & _
                  " '1' " & _
                  " ) "
            oBase.RunSQL(Str, Session("dbName"))
         Next
      Next

      ' Reads the delivery header with the custom-field columns built above. Customer is
      ' left-joined, so a missing customer gives an empty name rather than dropping the header.
      ' The exchange rate defaults to '0' and the currency to ''.
      Str = "select    transno, " & _
            "   brcode, " & _
            "   status, " & _
            "   transDate, " & _
            "   remarks, " & _
            "   deliveryDate, " & _
            "   docType, " & _
            "   documentDate, " & _
            "   customercode, " & _
            "   ifnull(v.customername,'') as customername, " & _
            "   ifnull(p.exchangeRate,'0') as exchangeRate, " & _
            "   ifnull(p.currencyCode,'') as currencyCode, " & _
            "   p.paymentTerms, " & _
            "   customerRefNo, " & _
            "   totalBeforeDiscount, " & _
            "   discount, " & _
            "   freight, " & _
            "   tax, " & strUDF & _
            "   salesPerson, " & _
            "   totalPaymentDue " & _
            "From deliveryh p " & _
            "Left Join customer V on p.customerCode = V.code " & _
            "Where p.transno='" & Trim(strTransNoSql) & "'"
        dt = oBase.GetSQLQuery(Str, Session("dbName"))

        ' Fills the header controls from the delivery. Dates are shown as MM/dd/yyyy and money
        ' totals with two decimals. The remarks box records the source delivery number.
        For Each r As DataRow In dt.Rows
         txtRemarks.Text = "Based From: " & strTransNo
         txtDeliveryDate.Text = Format(CDate(r.Item("deliveryDate")), "MM/dd/yyyy")
         txtDocumentDate.Text = Format(CDate(r.Item("documentDate")), "MM/dd/yyyy")
         txtCustomerCode.Text = r.Item("customerCode")
         txtCustomerName.Text = r.Item("customerName")
         txtCustomerRefNo.Text = r.Item("customerRefNo")
         txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r.Item("totalBeforeDiscount")), 2)
         txtDiscount.Text = FormatNumber(CDbl(r.Item("discount")), 2)
         txtFreight.Text = FormatNumber(CDbl(r.Item("freight")), 2)
         txtTax.Text = r.Item("tax")
         txtTotalPaymentDue.Text = FormatNumber(CDbl(r.Item("totalPaymentDue")), 2)
         cbosalesPerson.SelectedValue = r.Item("salesPerson")
         cboPaymentTerms.SelectedValue = r.Item("paymentTerms")
         cboCurrency.SelectedValue = r.Item("currencyCode")
         txtExchangeRate.Text = FormatPrice(r.Item("exchangeRate"))
         cboDocType.SelectedValue = r.Item("docType")

         'return additional details
         For Each rUDF As DataRow In dtUDF.Rows
            If Trim(strUDF) = "" Then
               strUDF = "ifnull(U_" & rUDF("aliasID") & ",'') as U_" & rUDF("aliasID") & ","
            Else
               strUDF &= "ifnull(U_" & rUDF("aliasID") & ",'') as U_" & rUDF("aliasID") & ","
            End If

            ' A custom field's value is written to a control only when its dataType and
            ' validationType are A or N with N or V. Any other combination leaves its control
            ' untouched. Controls are found in pnlUDF by the prefix txtU_ or cboU_ plus the
            ' aliasID.
            If rUDF.Item("dataType") = "A" Then
               Select Case rUDF.Item("validationType")
                  Case "N"
                     Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rUDF("aliasID")), TextBox)
                     txt.Text = r("U_" & rUDF("aliasID"))
                     ' Only text fields of dataType A also keep their value in session, under the
                     ' control's own id.
                     Session("txtU_" & rUDF("aliasID")) = r("U_" & rUDF("aliasID"))

                  Case "V"
                     Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rUDF("aliasID")), DropDownList)
                     cbo.SelectedValue = r("U_" & rUDF("aliasID"))
               End Select
            ElseIf rUDF.Item("dataType") = "N" Then

               Select Case rUDF.Item("validationType")
                  Case "N"
                     Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rUDF("aliasID")), TextBox)
                     ' Numeric text fields are passed through DisplayPrice before display.
                     ' Drop-down fields of either type are set by value.
                     txt.Text = DisplayPrice(r("U_" & rUDF("aliasID")))
                  Case "V"
                     Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rUDF("aliasID")), DropDownList)
                     cbo.SelectedValue = r("U_" & rUDF("aliasID"))
               End Select
            End If

         Next

         ' Only the first header row is used, even if the query returns more than one.
         Exit For
      Next

        ' Session state is saved before the redirect. The redirect reloads the same URL, so the
        ' page is rebuilt from what was saved rather than from the current postback.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Converts any value to a string, with Nothing or DBNull becoming empty, and escapes it for a
    ''' MySQL string literal. The callers still add the surrounding quotes themselves.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
