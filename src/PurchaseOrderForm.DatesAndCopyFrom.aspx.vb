' Purchase order page logic that derives the delivery date from a payment term and copies open
' purchase quotation lines into a new order. PopulateDates reads the form's date text boxes and
' the term's offsets to rewrite the delivery date. The two buttons and SearchOpenTrans fill the
' popup grid with the vendor's open quotations. Picking a grid row runs
' OnSelectedCopyFromIndexChanged, which inserts the quotation's open lines as order lines, fills
' the header fields, saves session state and reloads the page.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sets the delivery date from the payment term's DueDateBasedOn base date, shifted by
    ''' StartMonths and then StartDays. Offsets of zero or less are ignored, so a term with both at
    ''' zero leaves the delivery date as it was.
    ''' </summary>
    Public Sub PopulateDates(sPaymentTerms)
        Dim rst As New DataTable
        Dim oCommand As String = ""
        Dim clsBase As New BasePage

        ' Blank or unparsable dates are reset to today first, so the CDate calls below always get
        ' a valid date.
        If Not IsDate(txtDeliveryDate.Text) Then txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtTransDate.Text) Then txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtDocumentDate.Text) Then txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")

        oCommand = "select " & _
                    "DueDateBasedOn, " & _
                    "       StartMonths, " & _
                    "       StartDays " & _
                    "From paymentterms i " & _
                    "where paymentTypeCode = '" & MySqlHelper.EscapeString(Trim(sPaymentTerms)) & "' "
        ' The term code is trimmed and escaped before going into the SQL text.
        rst = clsBase.GetSQLQuery(oCommand, Session("dbName"))

        ' If no row matches the code, the loop body never runs and the delivery date keeps its
        ' current value.
        For Each r In rst.Rows
            ' Any DueDateBasedOn value other than the three cases below changes nothing.
            Select Case r("DueDateBasedOn")
                Case "Document Date"
                    ' Example: a document date on the 15th with StartMonths 1 and StartDays 10
                    ' gives the 15th of the next month here, then the 25th on the next line.
                    ' DateAdd by months clamps to the last day of a shorter month.
                    If CDbl(r("StartMonths")) > 0 Then txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    ' When both StartMonths and StartDays are positive, the day offset is added
                    ' onto the month result.
                    If CDbl(r("StartDays")) > 0 Then txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                Case "Posting Date"
                    ' Same rule as the document date case, but counted from the posting
                    ' (transaction) date text box.
                    If CDbl(r("StartMonths")) > 0 Then txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    If CDbl(r("StartDays")) > 0 Then txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                Case "System Date"
                    ' Counted from the server's current time; only the date part survives the
                    ' MM/dd/yyyy format.
                    If CDbl(r("StartMonths")) > 0 Then txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), Now()), "MM/dd/yyyy")
                    If CDbl(r("StartDays")) > 0 Then txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now())), "MM/dd/yyyy")
            End Select
            ' Only the first matching term row is used.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Reruns the search with the typed filter and reopens the popup by client script, because the
    ''' postback reloads the page and closes it.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Does the same thing as the search button: rebinds the grid and reopens the popup.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Lists Open quotations for the vendor code in the text box whose number contains mTransNo,
    ''' newest date first and then highest number first. An empty filter becomes LIKE '%%' and
    ''' matches every open quotation of that vendor.
    ''' </summary>
    Public Sub SearchOpenTrans(mTransNo As String)
        Dim rst As New DataTable
        Dim oCommand As String = ""
        Dim clsBase As New BasePage

        ' The vendor name is selected as a constant column named customerName so the grid can show
        ' it beside each row. The filter's backslashes are doubled before escaping so that LIKE
        ' treats them as literal characters, while % and _ still act as wildcards.
        oCommand = "select " & _
                "transNo, " & _
                "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                "       '" & MySqlHelper.EscapeString(txtVendorName.Text) & "' as customerName " & _
                "From purchasequotationh  " & _
                "where vendorCode = '" & MySqlHelper.EscapeString(txtVendorCode.Text) & "'  " & _
                "  and `status` = 'Open' " & _
                "   and transNo like '%" & MySqlHelper.EscapeString(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
                "Order by purchasequotationh.transDate desc, transNo desc"
        rst = clsBase.GetSQLQuery(oCommand, Session("dbName"))

        ' Binding an empty table just shows an empty grid.
        gvCopyFrom.DataSource = rst
        gvCopyFrom.DataBind()
    End Sub

    ''' <summary>
    ''' Runs when a quotation is picked in the popup. Its number is read from the first grid cell,
    ''' which holds transNo because that column is selected first in SearchOpenTrans.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim oCommand As String = ""
        Dim clsBase As New BasePage
        Dim rst As New DataTable
        Dim rst2 As New DataTable
        Dim sTransNo As String = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with an open quantity above zero are copied, in the order they were added to
        ' the quotation. The item join is a left join, so lines without a matching item still come
        ' back, with isSalesBom set to 0.
        oCommand = "select " & _
                    "p.serNo, " & _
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
                    "From purchasequotationl p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='" & MySqlHelper.EscapeString(sTransNo) & "'" & _
                    "and p.openqty > 0 " & _
                    "Order by p.dtAdded "

        rst2 = clsBase.GetSQLQuery(oCommand, Session("dbName"))

        ' Each open line becomes one row in purchaseOrderl, with one insert per line.
        For Each r In rst2.Rows
            ' The new line's qty is the quotation line's open quantity, not its original qty.
            ' basedFrom 'PQ' and basedTransNo record the source quotation, and the branch and user
            ' codes come from the session. Numeric fields pass through CDbl and are written as
            ' quoted strings.
            oCommand = "Insert Into purchaseOrderl ( " & _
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
                        ") Values (  " & _
                        "'', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Trim(r("itemcd"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Trim(r("itemcd"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Trim(r("itemnm"))) & "', " & _
                        " '" & CDbl(r("unitprice")) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("currencyCode"))) & "', " & _
                        " '" & CDbl(r("exchangeRate")) & "', " & _
                        " '" & CDbl(r("openqty")) & "', " & _
                        " '', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("wrhse"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("UoMCode"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("discount"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("inventoryUOM"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("ItemsPerUnit"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("taxCode"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("taxAmount"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("lineTotalLocal"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("lineCurrency"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("lineTotalForeign"))) & "', " & _
                        " 'PQ', " & _
                        " '" & MySqlHelper.EscapeString(sTransNo) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("bomID"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("bomClass"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("ocrCode"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("ocrCode2"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("ocrCode3"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("ocrCode4"))) & "', " & _
                        " '" & MySqlHelper.EscapeString(Convert.ToString(r("ocrCode5"))) & "' " & _
                        " ) "
            clsBase.RunSQL(oCommand, Session("dbName"))
        Next

        ' Reads the quotation header and left-joins vendor, so a missing vendor yields an empty
        ' vendorName instead of dropping the row.
        oCommand = "select " & _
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
                    "From purchasequotationh p " & _
                    "Left Join vendor V on p.vendorcode = V.code " & _
                    "Where p.transno='" & MySqlHelper.EscapeString(Trim(sTransNo)) & "'"
        rst = clsBase.GetSQLQuery(oCommand, Session("dbName"))

        ' Copies only the first header row into the form; if nothing matches, the form fields stay
        ' unchanged.
        For Each r In rst.Rows
            txtRemarks.Text = "Based From SO: " & sTransNo
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = r("vendorCode")
            txtVendorName.Text = r("vendorName")
            txtVendorRefNo.Text = r("vendorRefNo")
            ' FormatNumber rounds to two decimals with digit grouping, so 1234.5 shows as
            ' 1,234.50. The tax field is assigned as it comes.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)

            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            txtBuyer.Text = r("buyer")
            ' The term code from the quotation must already be an item in the dropdown for this
            ' selection to take.
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            Exit For
        Next

        ' State is saved before the redirect because Response.Redirect ends this response. The
        ' page then reloads at the same URL as a new request and shows the copied lines.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

End Class
