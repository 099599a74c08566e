' Duplicates an existing purchase order into a new, unposted one, and handles a per-row duplicate
' action on the same page. The duplicate handler reads the source order's open lines and writes
' each back as a new line linked to the source number. It then loads the source header into the
' form and switches the page into new-order mode, keeping a freshly generated number in session.
' The row handler adds one item by code and reloads the page, but only while the form is editable.
' Both use the BasePage query helpers and session values for the database name, branch and user.
Imports System.Data
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports System.Web.Services
Imports VB = Microsoft.VisualBasic

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Doubles each backslash and each single quote so the value can sit inside a quoted SQL
    ''' literal; for example O'Neil\A becomes O''Neil\\A.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Copies the order whose number is in txtTransNo: its lines are written to the database first,
    ''' then its header is loaded into the form, and the page is left ready to post a new order.
    ''' </summary>
    Protected Sub btnDuplicate_Click(sender As Object, e As EventArgs)
        Dim sSQLCmd As String = ""
        Dim gh As New BasePage
        Dim GetData As New DataTable
        Dim GetDetails As New DataTable
        Dim toBasedTransNo As String = txtTransNo.Text

        ' Only lines with a remaining open quantity are read, in the order they were added. A
        ' missing item or a null BOM or distribution field comes back as 0 or empty text, so the
        ' insert below never receives DBNull for those columns.
        sSQLCmd = "select p.serNo, " & _
                  "       p.itemcd, " & _
                  "       p.itemnm, " & _
                  "       p.openqty, " & _
                  "       p.uomCode, " & _
                  "       p.unitprice, " & _
                  "       p.currencyCode, " & _
                  "       p.exchangeRate, " & _
                  "       p.qty, " & _
                  "       p.lnstatus, " & _
                  "       p.wrhse, " & _
                  "       p.UoMCode, " & _
                  "       p.discount, " & _
                  "       p.inventoryUOM, " & _
                  "       p.ItemsPerUnit, " & _
                  "       p.taxCode, " & _
                  "       format(ifnull(p.taxAmount,0),2) as taxAmount, " & _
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
                  "From purchaseOrderl p " & _
                  "Left Join Item I on p.itemcd = I.itmcode " &
                  "where p.transno='" & EscapeSql(toBasedTransNo) & "'" &
                  "and p.openqty > 0 " &
                  "Order by p.dtAdded "

        ' The target database is taken per user from the session's dbName value.
        GetDetails = gh.GetSQLQuery(sSQLCmd, Session("dbName"))

        ' Each open line becomes one new row. The copied quantity is the source's open quantity
        ' rather than its ordered quantity, so a line with qty 10 and openqty 6 is copied with qty
        ' 6. Line status starts blank, and basedFrom 'PQ' together with basedTransNo ties the row
        ' back to the source order.
        For Each GDrow In GetDetails.Rows
            sSQLCmd = "Insert Into purchaseOrderl ( " & _
              "transno,  " & _
              "brcode,  " & _
              "usercd,  " & _
              "serno,  " & _
              "itemcd,  " & _
              "itemnm,  " & _
              "unitprice,  " & _
              "currencyCode,  " & _
              "exchangeRate,  " & _
              "qty,  " & _
              "lnstatus,  " & _
              "wrhse,  " & _
              "UoMCode,  " & _
              "discount,  " & _
              "inventoryUOM,  " & _
              "ItemsPerUnit,  " & _
              "taxCode,  " & _
              "taxAmount,  " & _
              "lineTotalLocal,  " & _
              "lineCurrency,  " & _
              "lineTotalForeign,  " & _
              "basedFrom,  " & _
              "basedTransNo,  " & _
              "bomID,  " & _
              "bomClass,  " & _
              "ocrCode,  " & _
              "ocrCode2,  " & _
              "ocrCode3,  " & _
              "ocrCode4,  " & _
              "ocrCode5  " & _
              ") Values ( " & _
              " '', " & _
              " '" & EscapeSql(Convert.ToString(Session("brcode"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(Session("usercd"))) & "', " & _
              " '" & EscapeSql(Trim(GDrow.Item("itemcd"))) & "', " & _
              " '" & EscapeSql(Trim(GDrow.Item("itemcd"))) & "', " & _
              " '" & EscapeSql(Trim(GDrow.Item("itemnm"))) & "', " & _
              " '" & CDbl(GDrow.Item("unitprice")) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("currencyCode"))) & "', " & _
              " '" & CDbl(GDrow.Item("exchangeRate")) & "', " & _
              " '" & CDbl(GDrow.Item("openqty")) & "', " & _
              " '', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("wrhse"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("UoMCode"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("discount"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("inventoryUOM"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("ItemsPerUnit"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("taxCode"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("taxAmount"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("lineTotalLocal"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("lineCurrency"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("lineTotalForeign"))) & "', " & _
              " 'PQ', " & _
              " '" & EscapeSql(toBasedTransNo) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("bomID"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("bomClass"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("ocrCode"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("ocrCode2"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("ocrCode3"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("ocrCode4"))) & "', " & _
              " '" & EscapeSql(Convert.ToString(GDrow.Item("ocrCode5"))) & "' " & _
              " ) "

            gh.RunSQL(sSQLCmd, Session("dbName"))
        Next

        ' The header is read only after the lines are copied. The vendor join supplies just the
        ' name, which is cleared in the form below anyway.
        sSQLCmd = "select " & _
                     "   transno, " & _
                     "   brcode, " & _
                     "   status, " & _
                     "   transDate, " & _
                     "   remarks, " & _
                     "   deliveryDate, " & _
                     "   documentDate, " & _
                     "   vendorCode, " & _
                     "   ifnull(v.vendorName,'') as vendorName, " & _
                     "   p.paymentTerms, " & _
                     "   vendorRefNo, " & _
                     "   totalBeforeDiscount, " & _
                     "   discount, " & _
                     "   freight, " & _
                     "   tax, " & _
                     "   buyer, " & _
                     "   totalPaymentDue " & _
                     "From purchaseOrderh p " & _
                     "Left Join vendor V on p.vendorcode = V.code" &
                     " Where p.transno='" & EscapeSql(Trim(toBasedTransNo)) & "'"

        GetData = gh.GetSQLQuery(sSQLCmd, Session("dbName"))

        ' Only the first matching header is used. If the source number matches none, the header
        ' fields keep their current values, but the mode switch after the loop still runs.
        For Each GrDwrow In GetData.Rows
            txtRemarks.Text = "Based From SO: " & toBasedTransNo
            ' Both dates restart at today in month/day/year form instead of carrying over the
            ' source dates, and the vendor fields are cleared so a vendor must be chosen again.
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtVendorCode.Text = ""
            txtVendorName.Text = ""
            txtVendorRefNo.Text = ""
            ' Totals are shown with two decimals, so 1234.5 appears as 1,234.50 under the default
            ' regional grouping. A null total would make CDbl throw, so these header columns must
            ' hold numbers.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(GrDwrow.Item("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(GrDwrow.Item("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(GrDwrow.Item("freight")), 2)
            txtTax.Text = GrDwrow.Item("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(GrDwrow.Item("totalPaymentDue")), 2)
            txtBuyer.Text = GrDwrow.Item("buyer")
            ' The stored payment terms value must match an item already in the dropdown.
            cboPaymentTerms.SelectedValue = GrDwrow.Item("paymentTerms")

            Exit For
        Next

        txtTransNo.Text = ""
        ' The visible number is cleared and the new number is kept in session instead. Setting the
        ' status label to New also decides the print check below.
        Session("duplicate") = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnCopyFrom.Visible = False
        btnClose.Enabled = False

        ' The copy is a new order, so printing stays off until it is posted.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        ' Drafting and re-duplicating are hidden or disabled, while posting and cancelling are
        ' shown. The item list is repopulated, and the fields and grid are unlocked so the copied
        ' order can be edited before it is posted.
        btnSaveAsDraft.Visible = False
        btnDuplicate.Enabled = False
        lnkSearchCustomer.Style("display") = "normal"
        btnCancel.Visible = True
        btnPost.Visible = True
        PopulateItems(Nothing)
        EnableFields(True)
        EnableDisableGvList(True)
        btnApplyChanges.Enabled = True
    End Sub

    ''' <summary>
    ''' Adds the item whose code is held in hiddenItemCode as a new row, but only while the
    ''' reference box is enabled, which this handler treats as the sign that edit mode is on.
    ''' </summary>
    Protected Sub btnrowdup_Click(sender As Object, e As EventArgs)
        If txtPurchaseOrderReference.Enabled Then
            Dim g As String = hiddenItemCode.Text
            AddItem(g)
            ' Session state is saved before the redirect so the added row survives the reload.
            ' Redirecting to the same URL turns the postback into a fresh GET and ends the current
            ' response.
            SaveSession()
            Session("EditMode") = "False"
            Response.Redirect(Request.Url.AbsoluteUri)
        Else
            ' Outside edit mode nothing is added, and the user is told to press Edit first.
            ShowPopupMessage("Please Click Edit Button to Proceed", "Note!")
        End If

    End Sub

End Class
