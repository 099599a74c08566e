' Copies the open lines of one delivery line into AR invoice lines, carries their serial numbers
' across, and loads the delivery header into the invoice form's controls. Delivery lines with open
' quantity are read first and each is inserted into invoicel. The new invoice line id is then used
' to copy that delivery line's serialtrans rows, and after that the header query fills the
' textboxes, dropdowns and user-defined field controls. The connection comes from
' Session("dbName"), and the branch and user come from Session("brcode") and Session("usercd").
' Every text value is escaped through SqlText before it is spliced into SQL.
Imports IxveRia.Base
Imports IxveRia.Database
Imports IxveRia.Logger
Imports System.Data
Imports IxveRia.SignalR
Imports IxveRia.DynamicReports
Imports IxveRia.Reports
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Each call handles one delivery transno/dellID pair, so copying several deliveries means
    ''' calling it repeatedly. Lines and serials pile up, the header controls take the values of the
    ''' latest call, and remarks gain one "Based From" entry per distinct transno.
    ''' </summary>
    Sub SaveMultipleDel(ByVal transno As String, ByVal itemcode As String, ByVal qty As String, ByVal dellID As String)
        Dim sql As String = ""
        Dim objBase As New BasePage
        Dim ds As New DataTable
        Dim ds2 As New DataTable
        Dim dtUDF As New DataTable
        ' The user-defined field rows supply aliasID, dataType and validationType, which drive
        ' both the column fragment below and the control filling at the end.
        dtUDF = CustomFields(g_TableName)
        Dim cusfields As String = ""
        ' Builds one "ifnull(U_x,'') as U_x," entry per field, each ending in a comma because the
        ' fragment sits just before totalPaymentDue in the header select. For aliasIDs A1 and B2
        ' it gives "ifnull(U_A1,'') as U_A1,ifnull(U_B2,'') as U_B2,". With no fields it stays
        ' empty and the select is unchanged.
        For Each dr As DataRow In dtUDF.Rows
            If Trim(cusfields) = "" Then
                cusfields = "ifnull(U_" & dr.Item("aliasID") & ",'') as U_" & dr.Item("aliasID") & ","
            Else
                cusfields = cusfields & "ifnull(U_" & dr.Item("aliasID") & ",'') as U_" & dr.Item("aliasID") & ","
            End If
        Next

        ' Only delivery lines with openqty > 0 are read, so lines already fully consumed are
        ' skipped. wTax is 'Y' when the delivery's customer has a non-empty wTCode, and 'N'
        ' otherwise or when no header row matches.
        sql = "select p.itemcd, " & _
              "       p.itemcd, " & _
              "       i.itmnme as itemnm, " & _
              "       p.openqty, " & _
              "       p.uomCode, " & _
              "       p.unitprice, " & _
              "       p.currencyCode, " & _
              "       p.exchangeRate, " & _
              "       p.qty, " & _
              "       p.dellID, " & _
              "       p.lnstatus, " & _
              "       p.wrhse, " & _
              "       p.UoMCode, " & _
              "       p.discount, " & _
              "       p.discountamount, " & _
              "       p.WarrntTmpl, " & _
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
              "       ifnull(p.vatinc,'N') as vatinc, " & _
              "       ifnull((select if(ifnull(c.wTCode,'')='','N','Y') from deliveryh h join customer c on c.code=h.customercode where h.transNo=p.transno limit 1),'N') as wTax, " & _
              "       ifnull(ocrCode,'') as ocrCode, " & _
              "       ifnull(ocrCode2,'') as ocrCode2, " & _
              "       ifnull(ocrCode3,'') as ocrCode3, " & _
              "       ifnull(ocrCode4,'') as ocrCode4, " & _
              "       ifnull(ocrCode5,'') as ocrCode5 " & _
              "From deliveryl p " & _
              "Left Join Item I on p.itemcd = I.itmcode " & _
              "where p.transno='" + SqlText(transno) + "' AND dellID = '" + SqlText(dellID) + "' and p.openqty > 0 " & _
              "Order by p.dtAdded "
        ' Rows come back in dtAdded order, so the invoice lines are inserted in the order the
        ' delivery lines were added.
        ds2 = objBase.GetSQLQuery(sql, Session("dbName"))
        For Each dr As DataRow In ds2.Rows
            ' Each invoice line starts with an empty transno and lnstatus, takes the item code as
            ' serno, and keeps qty and openQty from the delivery. basedFrom 'DEL' with
            ' basedTransNo and basedLineID (the delivery dellID) records which delivery line it
            ' came from.
            sql = "Insert Into invoicel " & _
                  "( " & _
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
                  " openQty, " & _
                  " lnstatus, " & _
                  " wrhse, " & _
                  " UoMCode, " & _
                  " discount, " & _
                  " discountamount, " & _
                  " WarrntTmpl, " & _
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
                  " vatinc, " & _
                  " wTax, " & _
                  " ocrCode, " & _
                  " ocrCode2, " & _
                  " ocrCode3, " & _
                  " ocrCode4, " & _
                  " ocrCode5 " & _
                  " ) Values ( " & _
                  " '', " & _
                  " '" & SqlText(Session("brcode")) & "', " & _
                  " '" & SqlText(Session("usercd")) & "', " & _
                  " '" & SqlText(Trim(dr.Item("itemcd"))) & "', " & _
                  " '" & SqlText(Trim(dr.Item("itemcd"))) & "', " & _
                  " '" & SqlText(Trim(Convert.ToString(dr.Item("itemnm")))) & "', " & _
                  " '" & CDbl(dr.Item("unitprice")) & "', " & _
                  " '" & SqlText(dr.Item("currencyCode")) & "', " & _
                  " '" & CDbl(dr.Item("exchangeRate")) & "', " & _
                  " '" & CDbl(dr.Item("qty")) & "', " & _
                  " '" & CDbl(dr.Item("openqty")) & "', " & _
                  " '', " & _
                  " '" & SqlText(dr.Item("wrhse")) & "', " & _
                  " '" & SqlText(dr.Item("UoMCode")) & "', " & _
                  " '" & SqlText(dr.Item("discount")) & "', " & _
                  " '" & SqlText(dr.Item("discountamount")) & "', " & _
                  " '" & SqlText(dr.Item("WarrntTmpl")) & "', " & _
                  " '" & SqlText(dr.Item("inventoryUOM")) & "', " & _
                  " '" & SqlText(dr.Item("ItemsPerUnit")) & "', " & _
                  " '" & SqlText(dr.Item("taxCode")) & "', " & _
                  " '" & SqlText(dr.Item("taxAmount")) & "', " & _
                  " '" & SqlText(dr.Item("lineTotalLocal")) & "', " & _
                  " '" & SqlText(dr.Item("lineCurrency")) & "', " & _
                  " '" & SqlText(dr.Item("lineTotalForeign")) & "', " & _
                  " 'DEL', " & _
                  " '" & SqlText(transno) & "', " & _
                  " '" & SqlText(dr.Item("dellID")) & "', " & _
                  " '" & SqlText(dr.Item("bomID")) & "', " & _
                  " '" & SqlText(dr.Item("bomClass")) & "', " & _
                  " '" & SqlText(dr.Item("vatinc")) & "', " & _
                  " '" & SqlText(dr.Item("wTax")) & "', " & _
                  " '" & SqlText(dr.Item("ocrCode")) & "', " & _
                  " '" & SqlText(dr.Item("ocrCode2")) & "', " & _
                  " '" & SqlText(dr.Item("ocrCode3")) & "', " & _
                  " '" & SqlText(dr.Item("ocrCode4")) & "', " & _
                  " '" & SqlText(dr.Item("ocrCode5")) & "' " & _
                  " ) "
            ' The insert text is kept so it can be sent together with the LAST_INSERT_ID select in
            ' one batch.
            Dim insertQuery As String = sql

            ' lid stays 0 if the batch returns no row, and the serials below would then be written
            ' with LID 0.
            Dim lid As Double = 0
            Dim dstemp As New DataTable
            ' The new line's invlID is read with LAST_INSERT_ID() in the same batch as the insert,
            ' so it comes from the same connection. That value becomes the LID of the copied serials.
            sql = insertQuery & "; Select LAST_INSERT_ID() as invlID"
            dstemp = objBase.GetSQLQuery(sql, Session("dbName"))
            For Each dr3 As DataRow In dstemp.Rows
                lid = dr3.Item("invlID")
            Next

            ' Delivery serials are linked to their line through LID = dellID under the delivery
            ' transno. The outer loop keeps enumerating the Rows collection it took at its start,
            ' so reusing ds2 here does not disturb it.
            sql = "select p.serialNo, " & _
                  "       p.itemcode, " & _
                  "       p.qty " & _
                  "From serialtrans p where p.transno='" & SqlText(transno) & "'" & _
                  "       and p.LID = '" & SqlText(dr.Item("dellID")) & "' " & _
                  "Order by p.dtAdded "
            ds2 = objBase.GetSQLQuery(sql, Session("dbName"))
            For Each dr2 As DataRow In ds2.Rows
                ' Each copied serial is tied to the new invoice line through lid, tagged with
                ' fromModule 'ARI', and given an empty transNo. Both remqty and qty are set to the
                ' delivery serial's qty, and the row is marked active with the current time.
                sql = "Insert Into serialtrans " & _
                      "( " & _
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
                      " '" & lid & "', " & _
                      " 'ARI', " & _
                      " '', " & _
                      " '" & SqlText(Trim(dr2.Item("itemcode"))) & "', " & _
                      " '" & SqlText(Trim(dr2.Item("serialNo"))) & "', " & _
                      " '" & CDbl(dr2.Item("qty")) & "', " & _
                      " '" & CDbl(dr2.Item("qty")) & "', " & _
                      " '" & SqlText(Session("usercd")) & "', " & _
                      " now(), " & _
                      " '1' " & _
                      " ) "
                ' Each serial is inserted with its own statement, so a failure partway through
                ' leaves the earlier serials and the invoice line in place.
                objBase.RunSQL(sql, Session("dbName"))
            Next
        Next

        ' cusfields is concatenated after salesPerson. Its trailing comma is what separates it
        ' from totalPaymentDue, and amountBalance starts equal to totalPaymentDue.
        sql = "select    transno, " & _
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
              "   tax, " & _
              "   salesPerson, " & _
               cusfields & _
              "   totalPaymentDue, " & _
              "   totalPaymentDue as amountBalance, " & _
              "   shipToAddress, " & _
              "   billToAddress, " & _
              "   childBP " & _
              "From deliveryh p " & _
              "Left Join customer V on p.customercode = V.code " & _
              "Where p.transno='" & SqlText(Trim(transno)) & "'"
        ds = objBase.GetSQLQuery(sql, Session("dbName"))
        ' Only the first header row is used, because the loop leaves through Exit For after one
        ' pass.
        For Each dr As DataRow In ds.Rows
            If txtRemarks.Text <> "" Then
                ' A space is added to both sides of the search so a transno that prefixes another
                ' does not count as present. With remarks "Based From: D10 x", searching for
                ' "Based From: D1 " finds nothing, so D1 is still appended.
                If InStr(txtRemarks.Text & " ", "Based From: " & transno & " ") = 0 Then
                    txtRemarks.Text = txtRemarks.Text & " AND Based From: " & transno & " " & dr.Item("remarks")
                End If
            Else
                ' With empty remarks, the text starts directly with the delivery reference
                ' followed by the delivery's own remarks.
                txtRemarks.Text = "Based From: " & transno & " " & dr.Item("remarks")
            End If
            txtCustomerCode.Text = dr.Item("customercode")
            txtCustomerName.Text = dr.Item("customername")
            txtCustomerRefNo.Text = dr.Item("customerRefNo").ToString()
            ' Totals are shown to two decimals, while tax is shown as stored.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr.Item("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr.Item("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dr.Item("freight")), 2)
            txtTax.Text = dr.Item("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr.Item("totalPaymentDue")), 2)
            ' These SelectedValue assignments rely on the delivery's values already being among
            ' each dropdown's items.
            cbosalesPerson.SelectedValue = dr.Item("salesperson")
            cboPaymentTerms.SelectedValue = dr.Item("paymentTerms")
            cboCurrency.SelectedValue = dr.Item("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(dr.Item("exchangeRate")))
            cboDocType.SelectedValue = dr.Item("docType")
            cboShipTo.SelectedValue = dr.Item("shipToAddress")
            cboBillTo.SelectedValue = dr.Item("billToAddress")
            ' PopulateChildBP runs before cboChildBP is set, so the selection is applied to the
            ' list that call leaves behind.
            PopulateChildBP()
            cboChildBP.SelectedValue = dr.Item("childBP")
            ' Each field's control is found in pnlUDF by name, txtU_ or cboU_ followed by aliasID,
            ' and the header column U_ plus aliasID supplies the value.
            For Each drFill As DataRow In dtUDF.Rows
                If Trim(cusfields) = "" Then
                    cusfields = "ifnull(U_" & drFill.Item("aliasID") & ",'') as U_" & drFill.Item("aliasID") & ","
                Else
                    cusfields = cusfields & "ifnull(U_" & drFill.Item("aliasID") & ",'') as U_" & drFill.Item("aliasID") & ","
                End If

                ' Alphanumeric fields with validationType "N" go to a textbox and are also kept in
                ' Session under the textbox's name. "V" fields select a dropdown value, and any
                ' other combination is left untouched.
                If drFill.Item("dataType") = "A" Then
                    Select Case drFill.Item("validationType")
                        Case "N"
                            ' TryCast returns Nothing when no control of that name and type exists
                            ' in pnlUDF, and the next line then throws.
                            Dim txtU_Custom As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFill.Item("aliasID")), TextBox)
                            txtU_Custom.Text = dr.Item("U_" & drFill.Item("aliasID"))
                            Session("txtU_" & drFill.Item("aliasID")) = dr.Item("U_" & drFill.Item("aliasID"))
                        Case "V"
                            Dim cboU_Custom As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drFill.Item("aliasID")), DropDownList)
                            cboU_Custom.SelectedValue = dr.Item("U_" & drFill.Item("aliasID"))
                    End Select
                ElseIf drFill.Item("dataType") = "N" Then
                    Select Case drFill.Item("validationType")
                        Case "N"
                            Dim txtU_Custom As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFill.Item("aliasID")), TextBox)
                            ' Numeric fields are shown through DisplayPrice. The ifnull default ''
                            ' stays empty text, since CDbl would throw on it.
                            txtU_Custom.Text = If(Trim(Convert.ToString(dr.Item("U_" & drFill.Item("aliasID")))) = "", "", DisplayPrice(CDbl(dr.Item("U_" & drFill.Item("aliasID")))))
                        ' Numeric dropdown fields take the stored value as the selection without
                        ' numeric formatting.
                        Case "V"
                            Dim cboU_Custom As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drFill.Item("aliasID")), DropDownList)
                            cboU_Custom.SelectedValue = dr.Item("U_" & drFill.Item("aliasID"))
                    End Select
                End If
            Next
            ' Leaving after the first row keeps the header values from a single delivery header
            ' even if the query returned more.
            Exit For
        Next


    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string. MySqlHelper.EscapeString
    ''' then escapes quotes and backslashes so the value stays inside the surrounding single-quoted
    ''' literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
