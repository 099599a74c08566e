' Backs the credit memo page's three grid selections. Picking a return copies each of its open
' lines into arcreditmemol under the current user, with an empty transno and the return as the
' base document. It also copies each line's active RETURN serials into serialtrans as ARCM rows
' keyed to the new line's invlID, then fills the header fields from returnh, saves the session and
' reloads the page. Picking an item line opens the serial/batch popup for tracked items, and
' picking a serial in that popup deactivates its ARCM row and refreshes the popup. SqlText escapes
' every text value concatenated into the SQL.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCashClass
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Copies every open line of the chosen return, with its serials, into the current user's memo
    ''' lines. For example, a return with two open lines, one carrying three active serials, adds
    ''' two arcreditmemol rows and three ARCM serialtrans rows, all pointing at the two new invlIDs.
    ''' </summary>
    Protected Sub OnSelectedCopyFromReturnIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCopyFromReturn.SelectedIndexChanged
        Dim sSql As String = ""
        Dim obj As New BasePage
        Dim dtMain As New DataTable
        Dim dtSub As New DataTable

        ' The return number in the first cell is used three ways: as the filter for lines, serials
        ' and header, and as basedTransNo on each copied line.
        Dim transNo As String = gvCopyFromReturn.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are taken, ordered by dtAdded so the memo lines
        ' follow the return's order; ifnull supplies 0, '' or 'N' for the BOM, VAT and ocr
        ' columns.
        sSql = "select " & _
                 "p.itemcd, " & _
                 "p.itemcd, " & _
                 "p.itemnm, " & _
                 "p.openqty, " & _
                 "p.uomCode, " & _
                 "p.unitprice, " & _
                 "p.currencyCode, " & _
                 "p.exchangeRate, " & _
                 "p.qty, " & _
                 "p.lnstatus, " & _
                 "p.wrhse, " & _
                 "p.dellID, " & _
                 "p.UoMCode, " & _
                 "p.discount, " & _
                 "p.inventoryUOM, " & _
                 "p.ItemsPerUnit, " & _
                 "p.taxCode, " & _
                 "p.taxAmount, " & _
                 "p.lineTotalLocal, " & _
                 "p.lineCurrency, " & _
                 "p.lineTotalForeign, " & _
                 "ifnull(i.isSalesBom,0) as isSalesBom, " & _
                 "ifnull(p.bomID,0) as bomID, " & _
                 "ifnull(p.bomClass,'') as bomClass, " & _
                 "ifnull(p.vatinc,'N') as vatinc, " & _
                 "ifnull(ocrCode,'') as ocrCode, " & _
                 "ifnull(ocrCode2,'') as ocrCode2, " & _
                 "ifnull(ocrCode3,'') as ocrCode3, " & _
                 "ifnull(ocrCode4,'') as ocrCode4, " & _
                 "ifnull(ocrCode5,'') as ocrCode5 " & _
                 "From returnl p " & _
                 "Left Join Item I on p.itemcd = I.itmcode " & _
                 "where p.transno='" & SqlText(transNo) & "' and p.openqty > 0 " & _
                 "Order by p.dtAdded "
        dtSub = obj.GetSQLQuery(sSql, Session("dbName"))

        ' dtSub is reassigned to the serial query inside this loop, but For Each keeps enumerating
        ' the line table it captured at entry.
        For Each row As Object In dtSub.Rows

            ' transno is left empty and lnstatus and wTax are blank, with WtaxAmount set to zero.
            ' qty takes the return's openqty rather than its original qty, and
            ' basedFrom/basedTransNo/basedLineID record the source as RETURN, the return number
            ' and its dellID. unitprice, exchangeRate and openqty pass through CDbl, so a null
            ' there throws, while other columns go through SqlText, which turns null into an empty
            ' string.
            sSql = "Insert Into arcreditmemol " & _
                       "( " & _
                       "transno, " & _
                       "brcode, " & _
                       "usercd, " & _
                       "serno, " & _
                       "itemcd, " & _
                       "itemnm, " & _
                       "unitprice, " & _
                       "currencyCode, " & _
                       "exchangeRate, " & _
                       "qty, " & _
                       "lnstatus, " & _
                       "wrhse, " & _
                       "UoMCode, " & _
                       "discount, " & _
                       "inventoryUOM, " & _
                       "ItemsPerUnit, " & _
                       "taxCode, " & _
                       "taxAmount, " & _
                       "lineTotalLocal, " & _
                       "lineCurrency, " & _
                       "lineTotalForeign, " & _
                       "basedFrom, " & _
                       "basedTransNo, " & _
                       "basedLineID, " & _
                       "bomID, " & _
                       "bomClass, " & _
                       "wTax, " & _
                       "WtaxAmount, " & _
                       "vatinc, " & _
                       "ocrCode, " & _
                       "ocrCode2, " & _
                       "ocrCode3, " & _
                       "ocrCode4, " & _
                       "ocrCode5 " & _
                       ") " & _
                       "Values " & _
                       "( " & _
                       " '', " & _
                       " '" & SqlText(Session("brcode")) & "', " & _
                       " '" & SqlText(Session("usercd")) & "', " & _
                       " '" & SqlText(Trim(row("itemcd"))) & "', " & _
                       " '" & SqlText(Trim(row("itemcd"))) & "', " & _
                       " '" & SqlText(Trim(row("itemnm"))) & "', " & _
                       " '" & CDbl(row("unitprice")) & "', " & _
                       " '" & SqlText(row("currencyCode")) & "', " & _
                       " '" & CDbl(row("exchangeRate")) & "', " & _
                       " '" & CDbl(row("openqty")) & "', " & _
                       " '', " & _
                       " '" & SqlText(row("wrhse")) & "', " & _
                       " '" & SqlText(row("UoMCode")) & "', " & _
                       " '" & SqlText(row("discount")) & "', " & _
                       " '" & SqlText(row("inventoryUOM")) & "', " & _
                       " '" & SqlText(row("ItemsPerUnit")) & "', " & _
                       " '" & SqlText(row("taxCode")) & "', " & _
                       " '" & SqlText(row("taxAmount")) & "', " & _
                       " '" & SqlText(row("lineTotalLocal")) & "', " & _
                       " '" & SqlText(row("lineCurrency")) & "', " & _
                       " '" & SqlText(row("lineTotalForeign")) & "', " & _
                       " 'RETURN', " & _
                       " '" & SqlText(transNo) & "', " & _
                       " '" & SqlText(row("dellID")) & "', " & _
                       " '" & SqlText(row("bomID")) & "', " & _
                       " '" & SqlText(row("bomClass")) & "', " & _
                       " '', " & _
                       " '0', " & _
                       " '" & SqlText(row("vatinc")) & "', " & _
                       " '" & SqlText(row("ocrCode")) & "', " & _
                       " '" & SqlText(row("ocrCode2")) & "', " & _
                       " '" & SqlText(row("ocrCode3")) & "', " & _
                       " '" & SqlText(row("ocrCode4")) & "', " & _
                       " '" & SqlText(row("ocrCode5")) & "' " & _
                       " ) "
            obj.RunSQL(sSql, Session("dbName"))

            Dim intCurrID As Double = 0
            Dim dtCurrID As New DataTable

            ' The new line's ID is read back as the largest invlID this user owns, so it matches
            ' the row just inserted only while invlID grows with each insert and no other insert
            ' by the same user comes in between.
            sSql = "Select max(invlID) as invlID " & _
                   "From arcreditmemol " & _
                   "Where usercd = '" & SqlText(Session("usercd")) & "' "
            dtCurrID = obj.GetSQLQuery(sSql, Session("dbName"))

            ' The aggregate yields a single row, so this loop runs once and intCurrID ends as that
            ' maximum.
            For Each currRow As Object In dtCurrID.Rows
                intCurrID = currRow("invlID")
            Next

            ' Serials of the return line are its active RETURN rows, matched by the return's transno
            ' and the return line's dellID.
            sSql = "select " & _
                    "p.serialNo, " & _
                    "p.itemcode, " & _
                    "p.qty " & _
                    "From serialtrans p " & _
                    "where p.transno='" & SqlText(transNo) & "'" & _
                    "       and p.LID = '" & SqlText(row("dellID")) & "' " & _
                    "       and p.fromModule = 'RETURN' " & _
                    "       and p.isActive = '1' " & _
                    "Order by p.dtAdded "
            dtSub = obj.GetSQLQuery(sSql, Session("dbName"))

            ' Each serial becomes a new active ARCM row with LID set to the new memo line's ID and
            ' an empty transNo like the line. Both remqty and qty take the source qty, and the
            ' RETURN rows themselves are not changed.
            For Each row2 As Object In dtSub.Rows

                sSql = "Insert Into serialtrans " & _
                            "( " & _
                            "LID, " & _
                            "fromModule, " & _
                            "transNo, " & _
                            "itemcode, " & _
                            "serialNo, " & _
                            "remqty, " & _
                            "qty, " & _
                            "addedByuser, " & _
                            "dtAdded, " & _
                            "isActive " & _
                            " ) " & _
                            "Values " & _
                            "( " & _
                            " '" & intCurrID & "', " & _
                            " 'ARCM', " & _
                            " '', " & _
                            " '" & SqlText(Trim(row2("itemcode"))) & "', " & _
                            " '" & SqlText(Trim(row2("serialNo"))) & "', " & _
                            " '" & CDbl(row2("qty")) & "', " & _
                            " '" & CDbl(row2("qty")) & "', " & _
                            " '" & SqlText(Session("usercd")) & "', " & _
                            " now(), " & _
                            " '1' " & _
                            " ) "
                obj.RunSQL(sSql, Session("dbName"))

            Next
        Next

        '#Header Details
        sSql = "select " & _
                  "transno, " & _
                  "brcode, " & _
                  "status, " & _
                  "transDate, " & _
                  "remarks, " & _
                  "deliveryDate, " & _
                  "docType, " & _
                  "documentDate, " & _
                  "customercode, " & _
                  "ifnull(v.customername,'') as customername, " & _
                  "ifnull(p.exchangeRate,'0') as exchangeRate, " & _
                  "ifnull(p.currencyCode,'') as currencyCode, " & _
                  "p.paymentTerms, " & _
                  "customerRefNo, " & _
                  "totalBeforeDiscount, " & _
                  "discount, " & _
                  "ifnull(freight,0) as freight, " & _
                  "tax, " & _
                  "salesPerson, " & _
                  "totalPaymentDue, " & _
                  "totalPaymentDue as amountBalance " & _
                  "From returnh p " & _
                  "Left Join customer V on p.customercode = V.code " & _
                  "Where p.transno='" & SqlText(Trim(transNo)) & "'"
        dtMain = obj.GetSQLQuery(sSql, Session("dbName"))

        ' Only the first header row is applied (Exit For); if none is found, the header fields
        ' keep their current values.
        For Each row As Object In dtMain.Rows
            '--Return--
            txtRemarks.Text = "Based From: " & transNo
            ' Both dates are parsed with CDate and shown as MM/dd/yyyy, so a null date throws
            ' here.
            txtDeliveryDate.Text = Format(CDate(row("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(row("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = row("customercode")
            txtCustomerName.Text = row("customername")
            txtCustomerRefNo.Text = row("customerRefNo").ToString()
            ' Amounts are shown with two decimals, while tax is copied as stored and the exchange
            ' rate uses FormatModule's price format.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(row("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(row("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(row("freight")), 2)
            txtTax.Text = row("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(row("totalPaymentDue")), 2)
            ' Setting SelectedValue on a DropDownList to a value not in its items throws, so the
            ' return's terms, currency and document type must already be listed.
            cboPaymentTerms.SelectedValue = row("paymentTerms")
            cboCurrency.SelectedValue = row("currencyCode")
            txtExchangeRate.Text = FormatModule.FormatPrice(CDbl(row("exchangeRate")))
            cboDocType.SelectedValue = row("docType")
            Exit For
        Next

        ' The redirect reloads the same URL as a fresh GET, so the values just set reach the next
        ' request only through whatever SaveSession stores. Response.Redirect also ends the
        ' current response.
        Call SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Opens the serial/batch popup for the chosen memo line, reading code, name and tracking type
    ''' from cells 1, 2 and 20 and the quantity, line ID, items-per-unit and UoM from controls in
    ''' the row.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim itemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim itemName As String = gvList.SelectedRow.Cells(2).Text
        Dim trackingType As String = UCase(gvList.SelectedRow.Cells(20).Text)

        Dim txtQty As TextBox = gvList.SelectedRow.FindControl("txtItemQty")
        Dim itemQty As String = txtQty.Text

        Dim lblID As Label = TryCast(gvList.SelectedRow.Cells(3).FindControl("lblID"), Label)
        Dim lblItemsPerUnit As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
        Dim txtUOM As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtUOM"), TextBox)
        Dim txtUOMValue As String = txtUOM.Text

        Dim warehouse As String = UCase(CType(gvList.SelectedRow.FindControl("lblWrhse"), Label).Text)

        ' Items tracked as NONE stop here with a message; any value other than SERIAL or BATCH
        ' still opens the popup but leaves txtQtyPop as it was.
        If trackingType = "NONE" Then
            Call ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        Me.txtItemCodePop.Text = itemCode
        Me.txtItemNamePop.Text = itemName
        ' The quantity text goes through CDbl before DisplayQty, so non-numeric text in the row's
        ' qty box throws.
        Me.txtItemQtyPop.Text = DisplayQty(CStr(CDbl(itemQty)))
        Me.txtItemLineID.Text = lblID.Text
        Me.txtItemsPerUnitPop.Text = CStr(CDbl(lblItemsPerUnit.Text))
        Me.lblUOMPop.Text = txtUOMValue
        Me.lblUoMSelected.Text = txtUOMValue

        ' Serial items pick one unit at a time, so the pick quantity is fixed to 1 and locked.
        ' Batch items default to the whole line quantity and stay editable, so a batch line of 5
        ' shows 5.
        If UCase(trackingType) = "SERIAL" Then
            Me.txtQtyPop.Text = "1"
            Me.txtQtyPop.Enabled = False
        ElseIf UCase(trackingType) = "BATCH" Then
            Me.txtQtyPop.Text = itemQty
            Me.txtQtyPop.Enabled = True
        End If

        ' The status label is cleared before PopulateSerial fills the grid for this memo's
        ' transNo, item and line ID. The registered script then reopens the popup on the client
        ' after the postback.
        lblSerialPopStat.Text = ""
        PopulateSerial(Session("transNo"), itemCode, Me.txtItemLineID.Text)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Removing a serial is a soft delete: only the active ARCM row for this item, serial, session
    ''' transNo and line ID has isActive set to 0, and rows from other modules are not touched.
    ''' </summary>
    Protected Sub OnSelectedSerialIndexChanged(sender As Object, e As EventArgs) Handles gvSerial.SelectedIndexChanged
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim ssql As String = ""
        Dim serialNo As String = gvSerial.SelectedRow.Cells(0).Text

        '----Update serialtrans
        ssql = "Update serialtrans " & _
               "SET " & _
               "   isActive =0 " & _
               " where itemcode = '" & SqlText(Trim(txtItemCodePop.Text)) & "' " & _
               "   and isActive = '1' " & _
               "   and serialNo = '" & SqlText(Trim(serialNo)) & "' " & _
               "   and fromModule = 'ARCM' " & _
               "   and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
               "   and LID = '" & SqlText(Trim(txtItemLineID.Text)) & "' " & _
               "Order by serialNo, dtAdded"

        obj.RunSQL(ssql, Session("dbName"))

        ' The grid is rebuilt with the same keys so the removed serial no longer shows, and the
        ' popup is shown again because the postback closed it.
        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), Trim(txtItemLineID.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull. Anything else is converted to text and
    ''' escaped with MySqlHelper.EscapeString so it can sit between the single quotes the callers
    ''' add, for example ab'c becomes ab\'c.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
