' Partial code for the goods return page that copies an open goods receipt into draft return lines
' and handles the serial and batch popup. Picking a receipt in gvCopyFrom writes each open receipt
' line into goodsreturnl and each of its serials into serialtrans. It then fills the header fields
' from the receipt, saves the session and reloads the page. Picking a line in gvList opens the
' serial popup for that item. PopulateSerial lists the serials already tied to a return and
' decides whether more may be added.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

    Protected Sub OnSelectedCopyFromIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gvCopyFrom.SelectedIndexChanged

        Dim mSQL As String = ""
        Dim bp As New BasePage

        Dim dt2 = New DataTable
        Dim dt1 = New DataTable
        ' The first cell of the selected row holds the receipt's transaction number, and every
        ' query below is keyed on it.
        Dim mTransNo As String = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only receipt lines with open quantity above zero are copied, in the order they were
        ' added. Missing price, items-per-unit, warehouse and BOM values are replaced with 0, 1 or
        ' an empty string.
        mSQL = "" _
               + "select p.serNo, " _
               + "       p.itemcd, " _
               + "       p.grpolID, " _
               + "       p.itemnm, " _
               + "       p.openqty, " _
               + "       p.uomCode, " _
               + "       ifnull(p.wrhse,'') as wrhse, " _
               + "       ifnull(p.unitPrice,0) as uprice, " _
               + "       ifnull(p.itemsperUnit,1) as itemsperUnit, " _
               + "       (ifnull(p.unitPrice,0) * p.openqty) as totalPrice,  " _
               + "       ifnull(i.isSalesBom,0) as isSalesBom, " _
               + "       ifnull(p.bomID,0) as bomID, " _
               + "       ifnull(p.bomClass,'') as bomClass " _
               + "From grpol p " + "Left Join Item I on p.itemcd = I.itmcode " _
               + "where p.transno='" + SqlText(mTransNo) + "' and p.openqty > 0 " _
               + "Order by p.dtAdded "
        dt2 = bp.GetSQLQuery(mSQL, Session("dbName"))
        For Each drow2 As DataRow In dt2.Rows
            ' Each row is inserted with an empty transno, so it stays a draft owned by the current
            ' user and branch. The row records the receipt number and receipt line ID it came
            ' from, so each return line can be traced back to its source.
            mSQL = "" _
                   + "Insert Into goodsreturnl ( " _
                   + "transno, " _
                   + " brcode, " _
                   + " usercd, " _
                   + " serno, " _
                   + " itemcd, " _
                   + " itemnm, " _
                   + " qty, " _
                   + " itemsperUnit, " _
                   + " unitprice, " _
                   + " uomCode, " _
                   + " lnstatus, " _
                   + " wrhse, " _
                   + " basedFrom, " _
                   + " basedTransNo, " _
                   + " basedLineID, " _
                   + " dtAdded, " _
                   + " bomClass, " _
                   + " bomID " _
                   + " ) Values ( " _
                   + " '', " _
                   + " '" & SqlText(Session("brcode")) & "', " _
                   + " '" & SqlText(Session("usercd")) & "', " _
                   + " '" & SqlText(Trim(drow2("itemcd"))) & "', " _
                   + " '" & SqlText(Trim(drow2("itemcd"))) & "', " _
                   + " '" & SqlText(Trim(drow2("itemnm"))) & "', " _
                   + " '" & CDbl(drow2("openqty")) & "', " _
                   + " '" & CDbl(drow2("itemsperUnit")) & "', " _
                   + " '" & CDbl(drow2("uprice")) & "', " _
                   + " '" & SqlText(Trim(drow2("UoMCode"))) & "', " _
                   + " '', " _
                   + " '" & SqlText(drow2("wrhse").ToString()) & "', " _
                   + " 'GRPO', " _
                   + " '" & SqlText(mTransNo) & "', " _
                   + " '" & SqlText(drow2("grpolID")) & "', " _
                   + " now(), " _
                   + " '" & SqlText(drow2("bomClass").ToString()) & "', " _
                   + " '" & SqlText(drow2("bomID")) & "' " _
                   + " ) "
            bp.RunSQL(mSQL, Session("dbName"))

            ' Despite its name, this holds the highest grlID for the current user. It becomes the
            ' LID of the serial rows copied for this receipt line.
            Dim mTotalqty As Double = 0.0
            Dim dt1new As New DataTable
            mSQL = "Select max(grlID) as grlID " + "From goodsreturnl Where usercd = '" + SqlText(Session("usercd")) + "' "
            dt1new = bp.GetSQLQuery(mSQL, Session("dbName"))
            ' The insert just above gives this user at least one goodsreturnl row, so the max
            ' returns a value. If several rows came back, the last one read would win.
            For Each dr1new As DataRow In dt1new.Rows
                mTotalqty = dr1new("grlID")
            Next

            ' This picks the serials recorded against this exact receipt line through LID =
            ' grpolID. Only serials that still have a remaining quantity in OSRI are taken.
            mSQL = "select O.serialNo, " _
                   + "       O.itemcode, " _
                   + "       O.remQty " _
                   + "From serialtrans p " _
                   + "JOIN OSRI O on O.serialNo = P.serialNo and p.itemCode = O.itemCode " _
                   + "where p.transno='" + SqlText(mTransNo) + "' " _
                   + "      and p.LID = '" & SqlText(drow2("grpolID")) & "' " _
                   + "      and O.remQty > 0 " _
                   + "Order by p.dtAdded "
            dt1 = bp.GetSQLQuery(mSQL, Session("dbName"))
            For Each drow1 As DataRow In dt1.Rows

                ' Both remqty and qty are set to the serial's full remaining quantity. For
                ' example, a serial with remQty 2 is copied as returning 2. The rows use
                ' fromModule 'GRT' and isActive '1', which are the filters PopulateSerial reads
                ' back, and an empty transNo like the draft lines.
                mSQL = "" _
                       + "Insert Into serialtrans ( " _
                       + "LID, " _
                       + " fromModule, " _
                       + " transNo, " _
                       + " itemcode, " _
                       + " serialNo, " _
                       + " remqty, " _
                       + " qty, " _
                       + " addedByuser, " _
                       + " dtAdded, " _
                       + " isActive " _
                       + " ) Values ( " _
                       + " '" & mTotalqty & "', " _
                       + " 'GRT', " _
                       + " '', " _
                       + " '" & SqlText(Trim(drow1("itemcode"))) & "', " _
                       + " '" & SqlText(Trim(drow1("serialNo"))) & "', " _
                       + " '" & CDbl(drow1("remQty")) & "', " _
                       + " '" & CDbl(drow1("remQty")) & "', " _
                       + " '" & SqlText(Session("usercd")) & "', " _
                       + " now(), " _
                       + " '1' " _
                       + " ) "
                bp.RunSQL(mSQL, Session("dbName"))
            Next

        Next

        ' This loads the receipt header, using the vendor's name from the vendor table as
        ' supplier.
        mSQL = "" _
               + "select    transno,    " _
               + "brcode,    " _
               + "status,    " _
               + "transDate,    " _
               + "remarks,    " _
               + "deliveryDate,    " _
               + "documentDate,    " _
               + "vendorcode,    " _
               + "ifnull(v.vendorname,'') as supplier,    " _
               + "vendorContactPerson,    " _
               + "vendorRefNo,    " _
               + "totalBeforeDiscount,    " _
               + "discount,    " _
               + "doctype,    " _
               + "freight,    " _
               + "tax,    " _
               + "buyer,    " _
               + "totalPaymentDue,    " _
               + "ifnull(p.paymentTerms, '') as paymentTerms,    " _
               + "ifnull(p.PurchaseRequisition, '') as PurchaseRequisition,    " _
               + "ifnull(p.PurchaseOrderReference, '') as PurchaseOrderReference,    " _
               + "ifnull(p.receivingSlip, '') as receivingSlip " _
               + "From grpoh p " _
               + "Left Join vendor V on p.vendorcode = V.code " _
               + "Where p.transno='" + SqlText(Trim(mTransNo)) + "'"
        dt2 = bp.GetSQLQuery(mSQL, Session("dbName"))
        ' Exit For means only the first header row fills the form.
        For Each drow2 As DataRow In dt2.Rows
            'basedTransNo
            txtRemarks.Text = "Based From: " + mTransNo
            txtDeliveryDate.Text = Format(CDate(drow2("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(drow2("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = drow2("vendorcode")
            txtVendorName.Text = drow2("supplier")
            txtVendorRefNo.Text = drow2("vendorRefNo")
            ' This stores the source receipt number in the session, where SaveSession and later
            ' saves can pick it up.
            Session("basedTransNo") = drow2("transNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(drow2("totalBeforeDiscount")), 6)
            txtDiscount.Text = FormatNumber(CDbl(drow2("discount")), 6)
            txtFreight.Text = FormatNumber(CDbl(drow2("freight")), 6)
            txtTax.Text = drow2("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(drow2("totalPaymentDue")), 6)
            cboDocType.SelectedValue = drow2("doctype")
            txtPurchaseRequisition.Text = drow2("PurchaseRequisition")
            txtPurchaseOrderReference.Text = drow2("PurchaseOrderReference")
            txtReceivingSlip.Text = drow2("receivingSlip")
            cboPaymentTerms.SelectedValue = drow2("paymentTerms")
            ' This passes the receipt's payment terms to PopulateDates, so the date fields are set
            ' from the terms just selected.
            PopulateDates(drow2("paymentTerms"))
            Exit For
        Next

        ' SaveSession has to run before the redirect, because Response.Redirect ends the request.
        ' The redirect reloads the page so the grid shows the newly inserted draft lines.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Fixed cell indexes are used here: 1 is the item code, 2 the name, 5 the UoM and 9 the
        ' serial/batch management type. Moving a gvList column breaks these reads.
        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mItemName As String = gvList.SelectedRow.Cells(2).Text
        Dim mMgtType As String = UCase(gvList.SelectedRow.Cells(9).Text)
        Dim txtTempItemQty As TextBox = TryCast(gvList.SelectedRow.Cells(2).FindControl("txtItemQty"), TextBox)
        Dim mItemQty As String = txtTempItemQty.Text
        Dim mLineID As Label = TryCast(gvList.SelectedRow.Cells(2).FindControl("lblLineID"), Label)
        Dim mWarehouse As Label = TryCast(gvList.SelectedRow.Cells(2).FindControl("lblWhse"), Label)
        Dim mItemsPerUnit As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
        Dim mUoMCode As String = gvList.SelectedRow.Cells(5).Text

        ' Items whose management type is NONE never open the popup. The user gets a message
        ' instead.
        If mMgtType = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = mItemName
        txtItemQtyPop.Text = mItemQty
        txtLineIDPop.Text = mLineID.Text
        ' The label text is converted to a number, which fails if the label holds non-numeric
        ' text.
        txtItemsPerUnitPop.Text = CDbl(mItemsPerUnit.Text)
        lblUOMPop.Text = mUoMCode
        lblUoMSelected.Text = mUoMCode

        ' The current transaction number from the session and the line's warehouse decide which
        ' serials or batches are listed.
        PopulateSerialAndBatches(mItemCode, Session("transNo"), mMgtType, mLineID.Text, mWarehouse.Text)

        ' This registers a client script that calls ShowSerialPop after the postback, so the popup
        ' opens once the page renders.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    Public Sub PopulateSerial(mTransNo As String, mItemCode As String)

        Dim dt1 = New DataTable
        Dim bp As New BasePage
        Dim mSQL As String = ""

        ' This returns only active serials created by this module for the given item and
        ' transaction. The expiration date is formatted as month/day/year.
        mSQL = "" _
               + "select serialNo, " _
               + "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " _
               + "From serialtrans  " _
               + "where itemcode = '" + SqlText(mItemCode) + "'    " _
               + "and isActive = '1'    " _
               + "and fromModule = 'GRT'    " _
               + "and transNo = '" & SqlText(Trim(mTransNo)) & "' " _
               + "Order by serialNo, dtAdded"
        dt1 = bp.GetSQLQuery(mSQL, Session("dbName"))
        gvSerial.DataSource = dt1
        gvSerial.DataBind()

        ' The third column is shown only while the session has no transaction number.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If

        ' Adding is turned off once the number of listed serials equals the popup quantity. For
        ' example, with quantity 3, three serials disable the button and two leave it enabled.
        ' This needs txtItemQtyPop to be filled first, as gvList_OnSelectedItemIndexChanged does.
        If dt1.Rows.Count = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If

    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, then EscapeString escapes quotes and
    ''' similar characters. This lets the value be placed inside a single-quoted SQL literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

End Class
