' Copies an A/R invoice's open lines into delivery lines and fills the delivery header from that
' invoice, then drives a serial/batch popup for a chosen delivery line. The copy handler reads the
' invoice number from the selected grid row, inserts one deliveryl row per open invoicel row,
' loads the invoice header into the form controls, saves the session and redirects. The two popup
' handlers fill the popup text boxes and call PopulateSerialAndBatches before showing the popup
' through client script. PopulateSerial reads txtItemQtyPop, so that box must already hold a
' number, as the popup handlers leave it. All queries use the database named in Session("dbName").
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Doubles each backslash and each single quote so the value stays literal inside a quoted SQL
    ''' string, for example a'b\c becomes a''b\\c; the backslash matters for databases such as the
    ''' one the ifnull and date_format calls here suggest, where backslash escapes inside literals.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        Return VB.Replace(VB.Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Copies only invoice lines with openqty above zero, in the order they were added, and then
    ''' takes the header from the first matching invoiceh row; if there are no open lines nothing is
    ''' inserted but the header is still copied.
    ''' </summary>
    Protected Sub OnSelectedCopyFromARIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFromAR.SelectedIndexChanged
        Dim mySQL As String = ""
        Dim objDB As New BasePage
        Dim dt As New DataTable
        Dim dtDetl As New DataTable
        Dim strHdndraftID As String = ""
        ' The invoice number is read from the grid cell text, which a BoundField HTML-encodes. For
        ' example, "&" arrives as "&amp;".
        strHdndraftID = gvCopyFromAR.SelectedRow.Cells(0).Text

        '============================================ Get Detail
        mySQL = "select p.serNo, " &
               "       p.itemcd, " &
               "       p.itemnm, " &
               "       p.invlID, " &
               "       ifnull(p.openqty, 0) as openqty, " &
               "       p.uomCode, " &
               "       ifnull(p.unitprice, 0) as unitprice, " &
               "       p.currencyCode, " &
               "       ifnull(p.exchangeRate, 0) as exchangeRate, " &
               "       p.qty, " &
               "       p.lnstatus, " &
               "       p.wrhse, " &
               "       p.UoMCode, " &
               "       ifnull(p.discount, 0) as discount, " &
               "      ifnull(p.discountAmount, 0) as discountAmount, " &
               "      ifnull(p.WarrntTmpl, '') as WarrntTmpl, " &
               "      p.inventoryUOM, " &
               "       ifnull(p.ItemsPerUnit, 0) as ItemsPerUnit, " &
               "       p.taxCode, " &
               "       ifnull(p.taxAmount, 0) as taxAmount, " &
               "       ifnull(p.lineTotalLocal, 0) as lineTotalLocal, " &
               "       p.lineCurrency, " &
               "       ifnull(p.lineTotalForeign, 0) as lineTotalForeign, " &
               "       ifnull(i.isSalesBom,0) as isSalesBom, " &
               "       ifnull(p.bomID,0) as bomID, " &
               "       ifnull(p.bomClass,'') as bomClass, " &
               "       ifnull(p.vatinc,'N') as vatinc, " &
               "       ifnull(ocrCode,'') as ocrCode, " &
               "       ifnull(ocrCode2,'') as ocrCode2, " &
               "       ifnull(ocrCode3,'') as ocrCode3, " &
               "       ifnull(ocrCode4,'') as ocrCode4, " &
               "       ifnull(ocrCode5,'') as ocrCode5 " &
               "From invoicel p Left Join Item I on p.itemcd = I.itmcode " &
               "where p.transno='" & EscapeSqlText(strHdndraftID) & "' and p.openqty > 0 " &
               "Order by p.dtAdded "
        ' An invoice with no open lines returns an empty table, so the insert loop below does not
        ' run.
        dtDetl = objDB.GetSQLQuery(mySQL, Session("dbName"))
        For Each r0 In dtDetl.Rows
            ' Each copied line is inserted with an empty transno and lnstatus, serno and itemcd
            ' both take the item code, and qty takes the open quantity rather than the invoice
            ' quantity, so an invoice line of 10 with 4 still open becomes a delivery line of 4.
            mySQL = "Insert Into deliveryl ( " &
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
            " discountamount, " &
            " WarrntTmpl, " &
            " inventoryUOM, " &
            " ItemsPerUnit, " &
            " taxCode, " &
            " taxAmount, " &
            " lineTotalLocal, " &
            " lineCurrency, " &
            " lineTotalForeign, " &
            " basedFrom, " &
            " basedTransNo, " &
            " basedLineID, " &
            " bomID, " &
            " bomClass, " &
            " vatinc, " &
            " ocrCode, " &
            " ocrCode2, " &
            " ocrCode3, " &
            " ocrCode4, " &
            " ocrCode5 " &
            " ) " &
            "Values ( " &
            " '', " &
            " '" & EscapeSqlText(Convert.ToString(Session("brcode"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(Session("usercd"))) & "', " &
            " '" & EscapeSqlText(VB.Trim(r0("itemcd"))) & "', " &
            " '" & EscapeSqlText(VB.Trim(r0("itemcd"))) & "', " &
            " '" & EscapeSqlText(VB.Trim(r0("itemnm"))) & "', " &
            " '" & CDbl(r0("unitprice")) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("currencyCode"))) & "', " &
            " '" & CDbl(r0("exchangeRate")) & "', " &
            " '" & CDbl(r0("openqty")) & "', " &
            " '', " &
            " '" & EscapeSqlText(Convert.ToString(r0("wrhse"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("UoMCode"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("discount"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("discountamount"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("WarrntTmpl"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("inventoryUOM"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("ItemsPerUnit"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("taxCode"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("taxAmount"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("lineTotalLocal"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("lineCurrency"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("lineTotalForeign"))) & "', " &
            " 'A/R Reserve', " &
            " '" & EscapeSqlText(strHdndraftID) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("invlID"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("bomID"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("bomClass"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("vatinc"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("ocrCode"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("ocrCode2"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("ocrCode3"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("ocrCode4"))) & "', " &
            " '" & EscapeSqlText(Convert.ToString(r0("ocrCode5"))) & "' " &
            " ) "
            ' basedFrom, basedTransNo and basedLineID set in the statement above tie each delivery
            ' line back to its invoice and invoice line; each line is sent as its own statement.
            objDB.RunSQL(mySQL, Session("dbName"))
        Next 'details
        '============================================ Get Detail


        '============================================ Get Header
        mySQL = "select " &
           "   transno, " &
           "   brcode, " &
           "   status, " &
           "   transDate, " &
           "   remarks, " &
           "   deliveryDate, " &
           "   docType, " &
           "   documentDate, " &
           "   customercode, " &
           "   ifnull(v.customername,'') as customername, " &
           "   ifnull(p.exchangeRate,'0') as exchangeRate, " &
           "   ifnull(p.currencyCode,'') as currencyCode, " &
           "   p.paymentTerms, " &
           "   customerRefNo, " &
           "   totalBeforeDiscount, " &
           "   ifnull(discount,0) as discount, " &
           "   ifnull(freight,0) as freight, " &
           "   ifnull(tax,0) as tax, " &
           "   salesPerson, " &
           "   totalPaymentDue " &
           "From invoiceh p Left Join customer V on p.customerCode = V.code " &
           "Where p.transno='" & EscapeSqlText(VB.Trim(strHdndraftID)) & "'"
        dt = objDB.GetSQLQuery(mySQL, Session("dbName"))
        ' Only the first header row is used because of the Exit For; when no header row matches,
        ' the form controls keep whatever values they had.
        For Each r In dt.Rows
            '--------------------------- Populate Header
            txtRemarks.Text = "Based From A/R Invoice: " & strHdndraftID
            ' Dates are written as month/day/year, so a delivery date of 5 March 2024 shows as
            ' 03/05/2024.
            txtDeliveryDate.Text = VB.Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = VB.Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = r("customerCode")
            txtCustomerName.Text = r("customerName")
            txtCustomerRefNo.Text = r("customerRefNo")
            ' FormatNumber with 2 decimals turns 1234.5 into 1,234.50 under the current regional
            ' settings.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            ' Tax is shown as stored, without the two-decimal formatting given to the other
            ' totals.
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            ' The payment terms, currency and doc type from the invoice must match an item in each
            ' drop-down list, or ASP.NET raises an error for the missing value.
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboCurrency.SelectedValue = r("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(r("exchangeRate")))
            cboDocType.SelectedValue = r("docType")
            '--------------------------- Populate Header
            Exit For
        Next 'headers
        '============================================ Get Header

        SaveSession()
        ' Redirecting to the same URL turns the postback into a fresh GET, so a browser refresh
        ' does not post the copy again and insert the lines a second time.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Reads the selected gvList row by fixed cell positions: cell 1 item code, 2 item name, 5 unit
    ''' of measure, 9 serial/batch flag, with the quantity box and labels inside cell 0.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim strItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim strItemName As String = gvList.SelectedRow.Cells(2).Text
        '==== Begin Serial
        Dim isManageBySerial As String = UCase(gvList.SelectedRow.Cells(9).Text)
        '==== End Serial
        Dim Qty As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim lblDellID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblDellID"), Label)
        Dim strDellID As String = lblDellID.Text
        Dim uomInvt As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
        Dim UMO As String = gvList.SelectedRow.Cells(5).Text
        ' Items without serial or batch tracking stop here, before any popup field is changed.
        If isManageBySerial = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Return
        End If

        txtItemCodePop.Text = strItemCode
        txtItemNamePop.Text = strItemName
        ' Converting through CDbl first normalises the quantity, so "5.00" reaches DisplayQty as
        ' "5"; an empty or non-numeric quantity box makes CDbl throw.
        txtItemQtyPop.Text = DisplayQty(CStr(CDbl(Qty.Text)))
        txtItemLineID.Text = strDellID
        txtItemsPerUnitPop.Text = DisplayQty(uomInvt.Text)

        lblUOMPop.Text = UMO
        lblUoMSelected.Text = UMO

        lblSerialPopStat.Text = ""
        PopulateSerialAndBatches(strItemCode, Session("transNo"), isManageBySerial, strDellID)
        ' A client script block is written near the start of the form, so ShowSerialPop must
        ' already be defined in the page by that point.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' The clicked LinkButton's CommandArgument carries item code, name, quantity and serial flag
    ''' separated by semicolons, so an item name containing a semicolon would shift the later
    ''' fields.
    ''' </summary>
    Protected Sub ViewSeialBatch(ByVal sender As Object, e As EventArgs)
        Dim mySQL As String = ""
        Dim objDB As New BasePage

        Dim newValues As String()
        newValues = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";"c)


        Dim strItemCode As String = newValues(0)
        Dim strItemName As String = newValues(1)
        Dim Qty As String = newValues(2)
        Dim isManageBySerial As String = newValues(3)
        ' The line id comes from the gvList row whose link was clicked.
        Dim lnid As Label = TryCast(DirectCast(TryCast(sender, LinkButton).NamingContainer, GridViewRow).Cells(0).FindControl("lbllineID"), Label)
        Dim strlineID As String = lnid.Text
        ' Unlike the gvList handler, the flag is compared as given, without upper-casing.
        If isManageBySerial = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Return
        End If

        txtItemCodePop.Text = strItemCode
        txtItemNamePop.Text = strItemName
        ' The quantity is used as passed, without DisplayQty, and the items-per-unit box and
        ' unit-of-measure labels are left with their previous values.
        txtItemQtyPop.Text = Qty
        txtItemLineID.Text = strlineID

        lblSerialPopStat.Text = ""
        PopulateSerialAndBatches(strItemCode, Session("transNo"), isManageBySerial, strlineID)
        ' A startup script is written at the end of the form, so it runs after the popup's
        ' elements exist in the page.
        ScriptManager.RegisterStartupScript(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Lists the active serials recorded by the DEL module for one item on one transaction, ordered
    ''' by serial number and then by insertion time, with the expiration date formatted by the
    ''' database as month/day/year.
    ''' </summary>
    Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim dt As New DataTable
        Dim objDB As New BasePage
        Dim mySQL As String = ""
        mySQL = "select serialNo, " &
                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " &
                "From serialtrans  " &
                "where itemcode = '" & EscapeSqlText(mItemCode) & "'  " &
                "  and isActive = '1'  " &
                "  and fromModule = 'DEL'  " &
                "  and transNo = '" & EscapeSqlText(VB.Trim(mTransNo)) & "' " &
                "Order by serialNo, dtAdded"
        dt = objDB.GetSQLQuery(mySQL, Session("dbName"))
        gvSerial.DataSource = dt
        gvSerial.DataBind()
        ' A missing session value also compares equal to an empty string here, so the third column
        ' shows both when transNo is empty and when it is absent.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If
        ' The add button is disabled only when the serial count equals the popup quantity exactly:
        ' with a quantity of 3, three serials disable it while two or four leave it enabled.
        If dt.Rows.Count = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub

End Class
