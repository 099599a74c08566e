' Supports a goods return page by showing raw-material lines under a bill-of-materials row,
' loading a saved header into the form, recomputing payment totals, and clearing or locking header
' inputs. Each query is built as a string, with values passed through EscapeSql, and run with
' BasePage.GetSQLQuery against Session("dbName"). Session values transNo, brcode and usercd decide
' which rows are read. An empty transNo selects draft lines still owned by the current user and
' branch, and any other value selects lines stored under that transaction number.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Concatenating with "" turns Nothing into an empty string before CStr, then
    ''' MySqlHelper.EscapeString escapes quote characters so the result can sit inside the
    ''' single-quoted literals of the queries below.
    ''' </summary>
    Private Function EscapeSql(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(CStr(value & ""))
    End Function

    ''' <summary>
    ''' Binds the gvRawmaterials grid found inside the given parent row to the RM-class lines whose
    ''' bomID matches. A bomID of "0" means no BOM, so nothing is queried and the child grid is left
    ''' as it was.
    ''' </summary>
    Public Sub DisplayChild(ByRef row As GridViewRow, ByRef bomID As String)
        Dim gv As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
        Dim tbl As New DataTable
        Dim bp As New BasePage
        Dim sqlstr As String = ""

        If bomID <> "0" Then
            '--------------------------------------------------------display unposted------------------------------------------------------------------------
            If Session("transNo") = "" Then
                sqlstr = "select p.serNo," & _
                   "       p.itemcd," & _
                   "       p.itemnm," & _
                   "       p.qty," & _
                   "       p.qty as openQty," & _
                   "       ifnull(p.UoMCode,'') as UoMCode," & _
                   "       format(ifnull(p.unitPrice ,0), 6) as rmuprice," & _
                   "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice, " & _
                   "        Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                   "       (Case Ifnull(i.manageItemBy,'None') " & _
                   "           When 'None' then 0 " & _
                   "           Else Ifnull((" & _
                   "                       Select sum(qty) " & _
                   "                        From serialtrans " & _
                   "                         where itemcode = p.itemcd " & _
                   "                               and isActive = '1' " & _
                   "                               and fromModule = 'GRT' " & _
                   "                               and transNo = '" & EscapeSql(Trim(Session("transNo"))) & "' " & _
                   "                               and addedByUser = '" & EscapeSql(Trim(Session("usercd"))) & "' " & _
                   "                      ),0) " & _
                   "       End) as noOfSerial," & _
                   "       ifnull(p.bomID,'0') as bomID," & _
                   "       ifnull(p.bomClass,'') as bomClass" & _
                   " From goodsreturnl p" & _
                   " Left Join Item I on p.itemcd = I.itmcode" & _
                   " where p.transno=''" & _
                   "       and p.lnstatus=''" & _
                   "       and p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
                   "       and p.usercd='" & EscapeSql(Session("usercd")) & "' " & _
                   "       and ifnull(p.bomID,'0') = '" & EscapeSql(bomID) & "' " & _
                   "       and ifnull(p.bomClass,'')='RM' " & _
                   "Order by grlID "
            Else
                ' Saved branch: filters by transaction number alone, reads the stored openQty, and
                ' counts serials from every user on that transaction.
                sqlstr = "select p.serNo," & _
                  "       p.itemcd," & _
                  "       p.itemnm," & _
                  "       p.qty," & _
                  "       p.openQty as openQty," & _
                  "       ifnull(p.UoMCode,'') as UoMCode," & _
                  "       format(ifnull(p.unitPrice ,0), 6) as rmuprice," & _
                  "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice, " & _
                  "        Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                  "       (Case Ifnull(i.manageItemBy,'None') " & _
                  "           When 'None' then 0 " & _
                  "           Else Ifnull((" & _
                  "                       Select sum(qty) " & _
                  "                        From serialtrans " & _
                  "                         where itemcode = p.itemcd " & _
                  "                               and isActive = '1' " & _
                  "                               and fromModule = 'GRT' " & _
                  "                               and transNo = '" & EscapeSql(Trim(Session("transNo"))) & "' " & _
                  "                      ),0) " & _
                  "       End) as noOfSerial," & _
                  "       ifnull(p.bomID,'0') as bomID," & _
                  "       ifnull(p.bomClass,'') as bomClass" & _
                  " From goodsreturnl p" & _
                  " Left Join Item I on p.itemcd = I.itmcode" & _
                  " where p.transno='" & EscapeSql(Session("transNo")) & "' " & _
                  "       and ifnull(p.bomID,'0') = '" & EscapeSql(bomID) & "' " & _
                  "       and ifnull(p.bomClass,'')='RM' " & _
                  "Order by grlID "
            End If
            ' noOfSerial is 0 for items whose manageItemBy is None or that have no Item row;
            ' otherwise it is the summed qty of active GRT serial records for the item, or 0 when
            ' none exist.
            tbl = bp.GetSQLQuery(sqlstr, Session("dbName"))
            ' Keeps the BOM id on the grid control itself so it stays attached to this child grid.
            gv.ToolTip = bomID
            gv.DataSource = tbl
            gv.DataBind()
            Dim vmtotal As Double = 0
            Dim row_num As Integer = 0

            ' row_num pairs each table row with the grid row at the same index, which only lines
            ' up while the grid renders every bound row in table order.
            For Each tRow2 In tbl.Rows
                ' totalPrice comes back from MySQL FORMAT as text with six decimals and possible
                ' thousands separators, and it is converted implicitly for the sum. For example,
                ' 10.000000 plus 2.500000 gives a vmtotal of 12.5.
                vmtotal = vmtotal + tRow2("totalPrice")

                ' The query already guarantees bomID equals a non-"0" value and bomClass is RM, so
                ' in practice the test comes down to whether the item is serial or batch managed.
                If UCase(tRow2("manageItemBy")) <> "NONE" And (tRow2("bomID") = "0" Or (tRow2("bomID") <> "0" And tRow2("bomClass") = "RM")) Then
                    ' A line needs as many serials as its quantity. With qty 5 and noOfSerial 3
                    ' the row turns light yellow with its CSS class cleared, while 5 and 5 gets
                    ' myclass instead.
                    If Not CDbl(tRow2("qty")) = CDbl(tRow2("noOfSerial")) Then
                        gv.Rows(row_num).CssClass = ""
                        gv.Rows(row_num).BackColor = Drawing.Color.LightYellow
                    Else
                        gv.Rows(row_num).CssClass = "myclass"
                    End If
                End If

                row_num += 1
            Next

            ' The footer is written only when lines exist. Cells 5 and 6 are positional, so
            ' changing the grid's column order moves the label and subtotal.
            If tbl.Rows.Count > 0 Then
                gv.FooterRow.Cells(5).Text = " Subtotal:"
                gv.FooterRow.Cells(6).Text = FormatNumber(vmtotal, 6)
                gv.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
            End If
        End If


    End Sub

    ''' <summary>
    ''' Each amount box is normalised first, with numeric text reformatted to six decimals and
    ''' anything else replaced by "0.00". This ensures the CDbl calls in the final sum always
    ''' receive parseable text. For example, before-discount 100, freight 5, tax 10 and discount 12
    ''' give 117.000000.
    ''' </summary>
    Public Sub ComputeTotalPaymentDue()
        If IsNumeric(txtTotalBeforeDiscount.Text) = True Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 6)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) = True Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 6)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) = True Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 6)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtTax.Text) = True Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 6)
        Else
            txtTax.Text = "0.00"
        End If

        'compute total payment due
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 6)
    End Sub

    ''' <summary>
    ''' Reads the header for the number in txtTransNo and copies the first matching row into the
    ''' form. When no row matches, every field keeps its current value.
    ''' </summary>
    Public Sub ViewData()
        Dim bp As New BasePage
        Dim ltr As New DataTable
        Dim sqlstr As String = ""

        sqlstr = "select " & _
                    "   transno," & _
                    "   brcode," & _
                    "   status," & _
                    "   transDate," & _
                    "   ifnull(remarks,'') as remarks," & _
                    "   deliveryDate," & _
                    "   documentDate," & _
                    "   vendorcode," & _
                    "   ifnull(v.vendorName,'') as supplier," & _
                    "   ifnull(doctype,'') as doctype," & _
                    "   ifnull(GRPOReference,'') as GRPOReference," & _
                    "   ifnull(PurchaseOrderReference,'') as PurchaseOrderReference," & _
                    "   ifnull(purchaseRequisition,'') as purchaseRequisition," & _
                    "   ifnull(receivingSlip,'') as receivingSlip," & _
                    "   ifnull(p.paymentTerms,'') as paymentTerms," & _
                    "   vendorContactPerson," & _
                    "   ifnull(vendorRefNo,'') as vendorRefNo," & _
                    "   totalBeforeDiscount," & _
                    "   discount," & _
                    "   freight," & _
                    "   tax," & _
                    "   ifnull(buyer,'') as buyer," & _
                    "   totalPaymentDue" & _
                    " From goodsreturnh p" & _
                    " Left Join vendor V on p.vendorcode = V.code" & _
                    " Where p.transno='" & EscapeSql(Trim(txtTransNo.Text)) & "'"
        ltr = bp.GetSQLQuery(sqlstr, Session("dbName"))

        ' Exit For at the end of the body means at most one header row is ever applied.
        For Each tRow In ltr.Rows
            lblStatus.Text = tRow("status")
            ' Dates are shown as month/day/year text, so anything that parses these boxes later
            ' has to accept that layout.
            txtTransDate.Text = Format(CDate(tRow("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = tRow("remarks")
            txtDeliveryDate.Text = Format(CDate(tRow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(tRow("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = tRow("vendorcode")
            txtVendorName.Text = tRow("supplier")
            cboDocType.SelectedValue = tRow("doctype")
            txtVendorRefNo.Text = tRow("vendorRefNo")
            ' Amounts are reformatted to six decimals to match what ComputeTotalPaymentDue
            ' produces.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(tRow("totalBeforeDiscount")), 6)
            txtDiscount.Text = FormatNumber(CDbl(tRow("discount")), 6)
            txtFreight.Text = FormatNumber(CDbl(tRow("freight")), 6)
            txtTax.Text = tRow("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(tRow("totalPaymentDue")), 6)
            txtBuyer.Text = tRow("buyer")
            txtGRPOReference.Text = tRow("GRPOReference")
            txtPurchaseOrderReference.Text = tRow("PurchaseOrderReference")
            cboPaymentTerms.SelectedValue = tRow("paymentTerms")
            txtPurchaseRequisition.Text = tRow("purchaseRequisition")
            txtReceivingSlip.Text = tRow("receivingSlip")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header and item-entry inputs to blank, with the amount boxes set to "0" so a
    ''' later ComputeTotalPaymentDue still finds numeric text.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtQty.Text = ""
        txtPrice.Text = ""
        txtUom.Text = ""
        txtVendorCode.Text = ""
        txtVendorName.Text = ""
        ' An index of -1 leaves the document type with no selection, unlike payment terms, which
        ' falls back to its first entry.
        cboDocType.SelectedIndex = -1
        txtVendorRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtBuyer.Text = ""
        txtRemarks.Text = ""
        txtPurchaseOrderReference.Text = ""
        txtGRPOReference.Text = ""
        txtPurchaseRequisition.Text = ""
        txtReceivingSlip.Text = ""
        cboPaymentTerms.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Switches editing of the user-editable header inputs on or off together. The transaction
    ''' number, vendor code and name, total before discount and total payment due are not in this
    ''' list, so their Enabled state is left unchanged here.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtVendorRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        txtBuyer.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtPurchaseOrderReference.Enabled = mEnable
        txtGRPOReference.Enabled = mEnable
        txtPurchaseRequisition.Enabled = mEnable
        txtReceivingSlip.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
    End Sub

End Class
