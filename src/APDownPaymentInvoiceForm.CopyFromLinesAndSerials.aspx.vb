' Copies the open lines of a chosen purchase order into down payment invoice lines, fills the form
' header from that order, and runs the serial/batch popup. Selecting a row in gvCopyFrom reads the
' order number, inserts one apdownpaymentinvoicel row per open order line, loads the order header
' into the text boxes, then calls SaveSession and reloads the page. Selecting a row in gvList
' opens the popup through PopulateSerialAndBatches. That method either lists available stock for a
' new document or the recorded serials of an existing one. SqlText escapes values before they go
' into SQL literals and turns Nothing or DBNull into an empty string.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged

        Dim lSQL As String = ""
        Dim objval As New BasePage
        Dim dt As New DataTable
        Dim dti As New DataTable

        ' The first cell of the selected row holds the purchase order transno, which is used as
        ' the key for both the line query and the header query.
        Dim lsb As String = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty > 0 are returned, so fully received lines are skipped. Nullable
        ' columns get defaults: ItemsPerUnit 1, isSalesBom and bomID 0, vatinc 'N', the rest ''.
        ' Ordering by dtAdded makes the inserts follow the order's line sequence.
        lSQL = "select" & _
                " p.itemcd, " & _
                " p.itemcd, " & _
                " p.itemnm, " & _
                " p.openqty, " & _
                " p.uomCode, " & _
                " p.unitprice, " & _
                " p.currencyCode, " & _
                " p.exchangeRate, " & _
                " p.qty, " & _
                " p.polid, " & _
                " p.lnstatus, " & _
                " p.wrhse, " & _
                " p.UoMCode, " & _
                " p.discount, " & _
                " p.inventoryUOM, " & _
                " ifnull(p.ItemsPerUnit,1) as ItemsPerUnit, " & _
                " p.taxCode, " & _
                " p.taxAmount, " & _
                " p.lineTotalLocal, " & _
                " p.lineCurrency, " & _
                " p.lineTotalForeign, " & _
                " ifnull(i.isSalesBom,0) as isSalesBom, " & _
                " ifnull(p.bomID,0) as bomID, " & _
                " ifnull(p.bomClass,'') as bomClass, " & _
                " ifnull(p.vatinc,'N') as vatinc, " & _
                " ifnull(ocrCode,'') as ocrCode, " & _
                " ifnull(ocrCode2,'') as ocrCode2, " & _
                " ifnull(ocrCode3,'') as ocrCode3, " & _
                " ifnull(ocrCode4,'') as ocrCode4, " & _
                " ifnull(ocrCode5,'') as ocrCode5 " & _
                "From purchaseOrderl p " & _
                "Left outer Join Item I on p.itemcd = I.itmcode " & _
                "where p.transno='" & MySqlHelper.EscapeString(lsb) & "' " & _
                "and p.openqty > 0 " & _
                "Order by p.dtAdded "
        dti = objval.GetSQLQuery(lSQL, Session("dbName"))

        ' dr is late-bound, so column lookups by name are resolved at run time. Each insert runs
        ' on its own, so lines inserted before a failing one stay in the table.
        For Each dr In dti.Rows

            ' transno is left blank so the lines are not yet tied to a saved document, and serno
            ' takes the item code. qty takes openqty, not the ordered qty: a line ordered 10 with
            ' 4 open copies as 4. basedFrom 'PO', basedTransNo and basedLineID (polid) link each
            ' copied line back to its source line.
            lSQL = "Insert Into apdownpaymentinvoicel ( transno,  brcode,  usercd,  serno,  " & _
                " itemcd,  itemnm,  unitprice,  currencyCode,  exchangeRate,  qty,  lnstatus,  " & _
                " wrhse,  UoMCode,  discount,  inventoryUOM,  ItemsPerUnit,  taxCode,  taxAmount, " & _
                " lineTotalLocal,  lineCurrency,  lineTotalForeign, basedFrom,  basedTransNo, " & _
                " basedLineID, bomID, bomClass, " & _
                " vatinc, " & _
                " ocrCode, " & _
                " ocrCode2, " & _
                " ocrCode3, " & _
                " ocrCode4, " & _
                " ocrCode5  " & _
                ") Values " & _
                "(  '','" & SqlText(Session("brcode")) & "', " & _
                " '" & SqlText(Session("usercd")) & "', " & _
                " '" & SqlText(Trim(dr("itemcd"))) & "', " & _
                " '" & SqlText(Trim(dr("itemcd"))) & "', " & _
                " '" & SqlText(Trim(dr("itemnm"))) & "', " & _
                " '" & CDbl(dr("unitprice")) & "', " & _
                " '" & SqlText(dr("currencyCode")) & "', " & _
                " '" & CDbl(dr("exchangeRate")) & "', " & _
                " '" & CDbl(dr("openqty")) & "', " & _
                " '', " & _
                " '" & SqlText(dr("wrhse")) & "', " & _
                " '" & SqlText(dr("UoMCode")) & "', " & _
                " '" & SqlText(dr("discount")) & "', " & _
                " '" & SqlText(dr("inventoryUOM")) & "', " & _
                " '" & SqlText(dr("ItemsPerUnit")) & "', " & _
                " '" & SqlText(dr("taxCode")) & "', " & _
                " '" & SqlText(dr("taxAmount")) & "', " & _
                " '" & SqlText(dr("lineTotalLocal")) & "', " & _
                " '" & SqlText(dr("lineCurrency")) & "', " & _
                " '" & SqlText(dr("lineTotalForeign")) & "', " & _
                " 'PO', " & _
                " '" & MySqlHelper.EscapeString(lsb) & "', " & _
                " '" & SqlText(dr("polid")) & "', " & _
                " '" & SqlText(dr("bomID")) & "', " & _
                " '" & SqlText(dr("bomClass")) & "', " & _
                " '" & SqlText(dr("vatinc")) & "', " & _
                " '" & SqlText(dr("ocrCode")) & "', " & _
                " '" & SqlText(dr("ocrCode2")) & "', " & _
                " '" & SqlText(dr("ocrCode3")) & "', " & _
                " '" & SqlText(dr("ocrCode4")) & "', " & _
                " '" & SqlText(dr("ocrCode5")) & "' " & _
                " ) "

            objval.RunSQL(lSQL, Session("dbName"))

        Next

        ' Insert Header 
        lSQL = "select    transno,    brcode,    status,    " & _
            "transDate,    remarks,    deliveryDate,    docType,    " & _
            "documentDate,    vendorCode,    ifnull(v.vendorname,'') as vendorname,    " & _
            "ifnull(p.exchangeRate,'0') as exchangeRate,    " & _
            "ifnull(p.currencyCode,'') as currencyCode,    " & _
            "p.paymentTerms,    vendorRefNo,    totalBeforeDiscount,    " & _
            "discount,    freight,    tax,    buyer,    totalPaymentDue,    " & _
            "totalPaymentDue as amountBalance From purchaseOrderh p Left Join vendor V on p.vendorcode = V.code " & _
            "Where p.transno='" & MySqlHelper.EscapeString(Trim(lsb)) & "'"

        ' The header query joins vendor with a left join, so a missing vendor yields an empty name
        ' instead of dropping the row.
        dt = objval.GetSQLQuery(lSQL, Session("dbName"))

        ' Exit For means only the first header row is used. If no header matches, the text boxes
        ' keep their previous values.
        For Each dr In dt.Rows

            ' Any remarks already typed are replaced by a reference to the source order.
            txtRemarks.Text = "Based From: " & lsb

            txtDeliveryDate.Text = Format(CDate(dr("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dr("documentDate")), "MM/dd/yyyy")

            ' The vendor code and name are written into the fields named for a customer.
            txtCustomerCode.Text = dr("vendorCode")
            txtCustomerName.Text = dr("vendorname")
            txtCustomerRefNo.Text = If(IsDBNull(dr("vendorRefNo")), "", CStr(dr("vendorRefNo")))

            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dr("freight")), 2)
            ' Tax is assigned as stored, while the other totals are formatted to 2 decimals.
            txtTax.Text = dr("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr("totalPaymentDue")), 2)

            ' The payment terms value has to exist among the combo's items, or ASP.NET raises an
            ' exception when it is set.
            cboPaymentTerms.SelectedValue = dr("paymentTerms")

            Exit For
        Next

        ' SaveSession runs before the redirect because Response.Redirect with one argument ends
        ' the current response, so nothing after it executes.
        SaveSession()

        ' Redirecting to the page's own URL starts a fresh GET request for the same page.
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' The handler depends on the grid's column positions: cell 1 holds the item code, 2 the
    ''' description, 3 the quantity and 9 how the item is managed.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mDescription As String = gvList.SelectedRow.Cells(2).Text
        Dim mQty As String = gvList.SelectedRow.Cells(3).Text
        Dim mManageItemBy As String = UCase(gvList.SelectedRow.Cells(9).Text)

        ' The manage-by text is upper-cased, so "None" and "none" also give the message instead of
        ' opening the popup.
        If mManageItemBy = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
        Else
            txtItemCodePop.Text = mItemCode
            txtItemNamePop.Text = mDescription
            txtItemQtyPop.Text = mQty

            PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy)

            ' The popup is opened on the client by a script registered for the page returned from
            ' this postback.
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        End If


    End Sub


    ''' <summary>
    ''' Returns an escaped string for use inside single-quoted SQL literals. Nothing and DBNull both
    ''' become "", so a null column is inserted as an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

    ''' <summary>
    ''' Lists the serials recorded under module 'DEL' for one transaction and item, then sets up the
    ''' popup grid and add button.
    ''' </summary>
    Public Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim objval As New BasePage
        Dim dt As New DataTable
        Dim lSQL As String = ""

        lSQL = "select serialNo, " & _
               "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " & _
               "From serialtrans " & _
               " where itemcode = '" & SqlText(mItemCode) & "' " & _
               "   and isActive = '1' " & _
               "   and fromModule = 'DEL' " & _
               "   and transNo = '" & MySqlHelper.EscapeString(Trim(mTransNo)) & "' " & _
               "Order by serialNo, dtAdded"

        dt = objval.GetSQLQuery(lSQL, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' Grid column 2 is shown only while the session has no transaction number, that is, for a
        ' new document.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If

        ' The add button is disabled once the number of listed serials equals the popup quantity;
        ' for example, 5 rows against a quantity of 5 disables it.
        If dt.Rows.Count = txtItemQtyPop.Text Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Parameters are untyped, so they arrive as Object and are converted where they are compared
    ''' or trimmed.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy)
        Dim objval As New BasePage
        Dim dt As New DataTable
        Dim lSQL As String = ""
        Dim lSQL2 As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' A blank transaction number means a new document, so available stock is offered.
        ' Otherwise the serials already recorded for the document are shown read-only.
        If Trim(mTransNo) = "" Then     'NEW


            ' Lists stock rows for the item in the session's warehouse with status '0' and a
            ' positive remaining quantity, earliest expiration first. The qty subquery picks up
            ' what this user has already chosen for an unsaved 'APDP' entry (transNo blank), or 0
            ' when nothing is chosen yet.
            lSQL = "select serialNo, " & _
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                   "       ifNull(remqty, 0) as remqty, " & _
                   "       ifNull((Select qty " & _
                   "               From serialtrans " & _
                   "                where itemcode = '" & SqlText(mItemCode) & "' " & _
                   "                  and serialNo = O.serialNo " & _
                   "                  and addedByUser = '" & SqlText(Session("usercd")) & "' " & _
                   "                  and isActive = '1' " & _
                   "                  and fromModule = 'APDP' " & _
                   "                  and transNo = '' " & _
                   "             ), 0) as qty " & _
                   "From OSRI O " & _
                   "where itemcode = '" & SqlText(mItemCode) & "' " & _
                   "  and `warehousecode` = '" & SqlText(Session("fgWarehouseCode")) & "' " & _
                   "  and `status` = '0' " & _
                   "  and  ifNull(remqty, 0) > 0 " & _
                   lSQL2 & _
                   "Order by expirationdate, dtAdded"

            ' For a new document the grid can be edited and serials can be added.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            ' For an existing document the rows come from serialtrans entries under module 'DEL'
            ' for that transaction.
            lSQL = "select serialNo, " & _
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                   "       ifNull(remqty, 0) as remqty, " & _
                   "       ifNull(qty, 0) as qty " & _
                   "From serialtrans " & _
                   " where itemcode = '" & SqlText(mItemCode) & "' " & _
                   "   and isActive = '1' " & _
                   "   and fromModule = 'DEL' " & _
                   "   and transNo = '" & MySqlHelper.EscapeString(Trim(mTransNo)) & "' " & _
                   "Order by serialNo, dtAdded"

            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        dt = objval.GetSQLQuery(lSQL, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' Check selected rows
        Dim mSelectedTot As Double = 0
        ' Rebuilds the selection state from the bound rows: any row whose selected quantity is
        ' above zero is ticked and added to the total.
        For Each gvrow As GridViewRow In gvSerial.Rows
            If gvrow.RowType = DataControlRowType.DataRow Then
                Dim mSelected As String = CType(gvrow.Cells(4).FindControl("txtSelected"), TextBox).Text

                ' mSelected is text, so this comparison and the sum below depend on VB converting
                ' it to a number.
                If mSelected > 0 Then
                    Dim lblselect As CheckBox = CType(gvrow.Cells(0).FindControl("chkRow"), CheckBox)
                    lblselect.Checked = True

                    ' For example, rows with 2 and 3.5 selected give a total of 5.5, shown as
                    ' 5.500000.
                    mSelectedTot = mSelectedTot + mSelected
                End If

                ' Enable num of qty
                Dim lblSelectedQty As TextBox = CType(gvrow.Cells(4).FindControl("txtSelected"), TextBox)
                ' Serial-managed items keep the quantity box locked, while batch-managed items let
                ' it be edited. Any other value leaves the box's enabled state unchanged.
                If UCase(mManageItemBy) = "SERIAL" Then
                    lblSelectedQty.Enabled = False
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    lblSelectedQty.Enabled = True
                End If
            End If
        Next

        ' The total is shown with six decimals so that fractional batch quantities are displayed
        ' in full.
        lblTotalSelected.Text = FormatNumber(mSelectedTot, 6)

    End Sub

End Class
