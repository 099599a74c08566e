' Copies an open purchase order into the AP invoice being drafted, and fills the serial/batch
' picker popup. Choosing a PO in the copy-from grid inserts its still-open lines into apinvoicel
' with a blank transaction number and fills the header fields from the PO. It then saves session
' state and reloads the page. Choosing an item in the line grid opens the popup.
' PopulateSerialAndBatches lists available stock when the session transaction number is blank, and
' the serials already recorded for that transaction otherwise.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Cell 0 of the chosen copy-from row must hold the PO transaction number, since both queries
    ''' below key on it. Lines are inserted before the header is read, so a PO with lines but no
    ''' header row still adds lines while leaving the form fields as they were.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim mSelectedDRNo As String = ""
        Dim SQLString As String = ""
        Dim oDT As New DataTable
        Dim oDS As New DataTable
        Dim p As New BasePage

        mSelectedDRNo = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are copied, in the order they were added to the PO.
        ' The ifnull defaults (0 for isSalesBom and bomID, blank for bomClass and the ocrCode
        ' columns, 'N' for vatinc) keep those values from being null when they are written below.
        SQLString = "select p.itemcd, " &
                    "       p.itemcd, " &
                    "       p.itemnm, " &
                    "       p.openqty, " &
                    "       p.uomCode, " &
                    "       p.unitprice, " &
                    "       p.currencyCode, " &
                    "       p.exchangeRate, " &
                    "       p.qty, " &
                    "       p.lnstatus, " &
                    "       p.wrhse, " &
                    "       p.UoMCode, " &
                    "       p.discount, " &
                    "       p.inventoryUOM, " &
                    "       p.ItemsPerUnit, " &
                    "       p.taxCode, " &
                    "       p.taxAmount, " &
                    "       p.lineTotalLocal, " &
                    "       p.lineCurrency, " &
                    "       p.lineTotalForeign, " &
                    "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                    "       ifnull(p.bomID,0) as bomID, " &
                    "       ifnull(p.bomClass,'') as bomClass, " &
                    "       ifnull(ocrCode,'') as ocrCode, " &
                    "       ifnull(ocrCode2,'') as ocrCode2, " &
                    "       ifnull(ocrCode3,'') as ocrCode3, " &
                    "       ifnull(ocrCode4,'') as ocrCode4, " &
                    "       ifnull(ocrCode5,'') as ocrCode5, " &
                    "       ifnull(vatinc, 'N') AS vatinc " &
                    "From purchaseOrderl p " &
                    "Left Join Item I on p.itemcd = I.itmcode where p.transno='" & SqlText(mSelectedDRNo) & "' and p.openqty > 0 " &
                    "Order by p.dtAdded "
        oDS = p.GetSQLQuery(SQLString, Session("dbName"))

        ' One insert runs per open PO line, each as its own statement. Lines inserted before a
        ' failing one stay in the table.
        For Each DRRow In oDS.Rows
            ' Each row is written with a blank transno and stamped with the session branch and
            ' user, so the draft lines are tied to that user until the invoice is saved. serno
            ' receives the item code, lnstatus is left blank, and basedFrom 'PO' with basedTransNo
            ' records the source order. CDbl requires unitprice, exchangeRate and openqty to be
            ' non-null numbers; a DBNull value raises InvalidCastException and stops the loop.
            SQLString = "Insert Into apinvoicel ( " &
                        "transno, " &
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
                        " basedFrom, " &
                        " basedTransNo, " &
                        " bomID, " &
                        " bomClass, " &
                        " ocrCode, " &
                        " ocrCode2, " &
                        " ocrCode3, " &
                        " ocrCode4, " &
                        " ocrCode5, " &
                        " vatinc " &
                        " ) Values ( " &
                        " '', " &
                        " '" & SqlText(Session("brcode")) & "', " &
                        " '" & SqlText(Session("usercd")) & "', " &
                        " '" & SqlText(Trim(DRRow("itemcd"))) & "', " &
                        " '" & SqlText(Trim(DRRow("itemcd"))) & "', " &
                        " '" & SqlText(Trim(DRRow("itemnm"))) & "', " &
                        " '" & Convert.ToString(CDbl(DRRow("unitprice")), System.Globalization.CultureInfo.InvariantCulture) & "', " &
                        " '" & SqlText(DRRow("currencyCode")) & "', " &
                        " '" & Convert.ToString(CDbl(DRRow("exchangeRate")), System.Globalization.CultureInfo.InvariantCulture) & "', " &
                        " '" & Convert.ToString(CDbl(DRRow("openqty")), System.Globalization.CultureInfo.InvariantCulture) & "', " &
                        " '', " &
                        " '" & SqlText(DRRow("wrhse")) & "', " &
                        " '" & SqlText(DRRow("UoMCode")) & "', " &
                        " '" & SqlText(DRRow("discount")) & "', " &
                        " '" & SqlText(DRRow("inventoryUOM")) & "', " &
                        " '" & SqlText(DRRow("ItemsPerUnit")) & "', " &
                        " '" & SqlText(DRRow("taxCode")) & "', " &
                        " '" & SqlText(DRRow("taxAmount")) & "', " &
                        " '" & SqlText(DRRow("lineTotalLocal")) & "', " &
                        " '" & SqlText(DRRow("lineCurrency")) & "', " &
                        " '" & SqlText(DRRow("lineTotalForeign")) & "', " &
                        " 'PO', " &
                        " '" & SqlText(mSelectedDRNo) & "', " &
                        " '" & SqlText(DRRow("bomID")) & "', " &
                        " '" & SqlText(DRRow("bomClass")) & "', " &
                        " '" & SqlText(DRRow("ocrCode")) & "', " &
                        " '" & SqlText(DRRow("ocrCode2")) & "', " &
                        " '" & SqlText(DRRow("ocrCode3")) & "', " &
                        " '" & SqlText(DRRow("ocrCode4")) & "', " &
                        " '" & SqlText(DRRow("ocrCode5")) & "', " &
                        " '" & SqlText(DRRow("vatinc")) & "' " &
                        " ) "
            ' The qty column takes openqty, not the ordered qty. For example, ordered 10 with 4
            ' already handled gives openqty 6, so the invoice line gets 6. Values passed through
            ' CDbl are written with the invariant culture's decimal separator.
            p.RunSQL(SQLString, Session("dbName"))

        Next


        ' The header is read after the lines. A missing vendor leaves vendorname blank and a null
        ' exchange rate becomes '0'; amountBalance is only an alias of totalPaymentDue.
        SQLString = "select    transno, " &
                    "   brcode, " &
                    "   status, " &
                    "   transDate, " &
                    "   remarks, " &
                    "   deliveryDate, " &
                    "   docType, " &
                    "   documentDate, " &
                    "   vendorCode, " &
                    "   ifnull(v.vendorname,'') as vendorname, " &
                    "   ifnull(p.exchangeRate,'0') as exchangeRate, " &
                    "   ifnull(p.currencyCode,'') as currencyCode, " &
                    "   p.paymentTerms, " &
                    "   vendorRefNo, " &
                    "   totalBeforeDiscount, " &
                    "   discount, " &
                    "   freight, " &
                    "   tax, " &
                    "   buyer, " &
                    "   totalPaymentDue, " &
                    "   totalPaymentDue as amountBalance " &
                    "From purchaseOrderh p " &
                    "Left Join vendor V on p.vendorcode = V.code " &
                    "Where p.transno='" & SqlText(Trim(mSelectedDRNo)) & "'"

        oDT = p.GetSQLQuery(SQLString, Session("dbName"))

        ' Only the first header row is used because of the Exit For. deliveryDate and documentDate
        ' must be non-null, or CDate throws before any later field is set.
        For Each drRow In oDT.Rows
            ' The remarks are replaced rather than appended to, so any text the user typed earlier
            ' is lost. For PO 1001 the remarks become "Based From PO: 1001".
            txtRemarks.Text = "Based From PO: " & mSelectedDRNo
            txtDeliveryDate.Text = Format(CDate(drRow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(drRow("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = drRow("vendorCode")
            txtCustomerName.Text = drRow("vendorname")
            txtCustomerRefNo.Text = drRow("vendorRefNo")
            ' Money totals are shown with two decimals, so 1234.5 appears as 1,234.50 under a
            ' culture that uses a comma for grouping. Tax is copied unformatted.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(drRow("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(drRow("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(drRow("freight")), 2)
            txtTax.Text = drRow("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(drRow("totalPaymentDue")), 2)

            ' Each value assigned to SelectedValue must exist among that list's items, or the
            ' dropdown raises an error.
            cboPaymentTerms.SelectedValue = drRow("paymentTerms")
            cboCurrency.SelectedValue = drRow("currencyCode")
            txtExchangeRate.Text = FormatPrice(drRow("exchangeRate"))
            cboDocType.SelectedValue = drRow("docType")
            Exit For
        Next

        ' The session is saved before the redirect because Response.Redirect ends the current
        ' response. Reloading the same URL then rebuilds the page from the saved session and the
        ' newly inserted lines.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
    ''' <summary>
    ''' The line grid's columns are read by position: cell 1 holds the item code, 2 the name, 3 the
    ''' quantity and 9 the serial/batch mode. The mode is upper-cased, so "none", "Serial" and
    ''' "batch" match in any case.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mSelectedItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mSelectedItemName As String = gvList.SelectedRow.Cells(2).Text
        Dim mSelectedQty As String = gvList.SelectedRow.Cells(3).Text
        Dim mSelectedItemBy As String = UCase(gvList.SelectedRow.Cells(9).Text)

        ' Items that are not tracked by serial or batch get a message and never reach the popup.
        If mSelectedItemBy = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        txtItemCodePop.Text = mSelectedItemCode
        txtItemNamePop.Text = mSelectedItemName
        txtItemQtyPop.Text = mSelectedQty

        ' The popup text boxes are filled first so later code can read the quantity from
        ' txtItemQtyPop. The script call then opens the popup on the client after the postback.
        PopulateSerialAndBatches(mSelectedItemCode, Session("transNo"), mSelectedItemBy)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub
    ''' <summary>
    ''' Lists the active serials recorded under the DEL module for the given transaction and item.
    ''' It also toggles the add button by comparing how many rows were found with the quantity in
    ''' the popup.
    ''' </summary>
    Public Sub PopulateSerial(mTransNo As String, mItemCode As String)
        Dim oDT As New DataTable
        Dim p As New BasePage
        Dim SQLstring As String = ""

        SQLstring = "select serialNo, " &
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " &
                    "From serialtrans " &
                    " where itemcode = '" & SqlText(mItemCode) & "' " &
                    "   and isActive = '1' " &
                    "   and fromModule = 'DEL' " &
                    "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " &
                    "Order by serialNo, dtAdded"
        oDT = p.GetSQLQuery(SQLstring, Session("dbName"))
        gvSerial.DataSource = oDT
        gvSerial.DataBind()

        ' Grid column 2 is shown only while the session transaction number is blank, and is hidden
        ' for an existing transaction.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If


        ' The add button turns off once the number of listed serials equals the popup quantity.
        ' With a quantity of 3, three rows disable it and two rows leave it enabled. txtItemQtyPop
        ' must hold a number, or CDbl throws.
        If oDT.Rows.Count = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' The parameters are untyped, so any value can be passed. Both labels are cleared first so no
    ''' totals or status from a previous item remain.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy)
        Dim oDT As New DataTable
        Dim p As New BasePage
        Dim SQLstring As String = ""
        Dim strAddedSN As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        If Trim(mTransNo) = "" Then 'IF NEW TRANSACTION
            ' Lists stock of the item in the session's fgWarehouseCode that has status '0' and a
            ' remaining quantity above zero. The qty column is this user's pending APRI selection
            ' with a blank transaction number, or 0 if there is none. The subquery must match at
            ' most one serialtrans row per serial, or MySQL rejects it.
            SQLstring = "select serialNo, " &
                        "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                        "       ifNull(remqty, 0) as remqty, " &
                        "       ifNull((Select qty " &
                        "               From serialtrans  " &
                        "               where itemcode = '" & SqlText(mItemCode) & "'" &
                        "                   and serialNo = O.serialNo" &
                        "                   and addedByUser = '" & SqlText(Session("usercd")) & "' " &
                        "                  and isActive = '1' " &
                        "                  and fromModule = 'APRI' " &
                        "                  and transNo = '' " &
                        "              ), 0) as qty " &
                        "From OSRI O " &
                        "where itemcode = '" & SqlText(mItemCode) & "' " &
                        "   and `warehousecode` = '" & SqlText(Session("fgWarehouseCode")) & "' " &
                        "   and `status` = '0' " &
                        "   and  ifNull(remqty, 0) > 0 " &
                        strAddedSN &
                        "Order by expirationdate, dtAdded"
            ' For a new transaction the grid is editable and serials can be added.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else 'IF FOR EDIT:
            ' In edit mode the rows come from serialtrans for the saved transaction under the DEL
            ' module. The add button is hidden and the grid disabled, so the popup is read-only.
            SQLstring = "select serialNo, " &
                        "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                        "       ifNull(remqty, 0) as remqty, " &
                        "       ifNull(qty, 0) as qty " &
                        "From serialtrans " &
                        " where itemcode = '" & SqlText(mItemCode) & "' " &
                        "   and isActive = '1' " &
                        "   and fromModule = 'DEL' " &
                        "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " &
                        "Order by serialNo, dtAdded"

            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False

        End If
        oDT = p.GetSQLQuery(SQLstring, Session("dbName"))
        gvSerial.DataSource = oDT
        gvSerial.DataBind()

        Dim mTotalSelectedBatches As Double = 0

        ' The grid's template must contain txtSelected in cell 4 and chkRow in cell 0. If either
        ' is missing, TryCast yields Nothing and the property access throws. txtSelected must also
        ' hold a number for CDbl.
        For Each item As GridViewRow In gvSerial.Rows
            If item.RowType = DataControlRowType.DataRow Then
                Dim mSelectedBatchValue As String = TryCast(item.Cells(4).FindControl("txtSelected"), TextBox).Text

                ' Any row with a quantity already chosen is pre-checked, and that quantity is
                ' added to the running total.
                If CDbl(mSelectedBatchValue) > 0 Then
                    Dim chk As CheckBox = TryCast(item.Cells(0).FindControl("chkRow"), CheckBox)

                    chk.Checked = True

                    mTotalSelectedBatches = mTotalSelectedBatches + CDbl(mSelectedBatchValue)
                End If

                Dim mTxt As TextBox = TryCast(item.Cells(4).FindControl("txtSelected"), TextBox)

                ' Serial items keep their quantity box read-only, while batch items can edit
                ' theirs. Any other mode leaves the box as the template set it.
                Select Case UCase(mManageItemBy)
                    Case "SERIAL"
                        mTxt.Enabled = False
                    Case "BATCH"
                        mTxt.Enabled = True
                End Select
            End If
        Next

        ' The total is shown with six decimals: batches of 2.5 and 1 give 3.500000.
        lblTotalSelected.Text = FormatNumber(mTotalSelectedBatches, 6)
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Turns the value into a string with Convert.ToString and escapes it with
    ''' MySqlHelper.EscapeString. The result can then be placed between single quotes in the SQL
    ''' text built above.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

End Class
