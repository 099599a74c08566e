' Fills the invoice's due date from payment terms, and copies an open goods receipt into the AP
' invoice being drafted. The copy-from search buttons load open receipts for the current vendor
' into gvCopyFrom and queue the ShowCopyFrom script so the popup reopens after the postback.
' Picking a grid row inserts the receipt's open lines into apinvoicel and loads its header values
' into the form. It then calls SaveSession and redirects to the same URL. PopulateDates first puts
' today's date into any blank or invalid date box, then applies the offset from the first matching
' payment-term row.
Imports System.Data
Imports System.Web.UI
Imports MySql.Data.MySqlClient
Imports QCore

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The parameter has no type, so it is Object. Only the first paymentterms row is applied. If
    ''' no row matches, or DueDateBasedOn is none of the three values tested, the delivery date
    ''' keeps its entered or defaulted value.
    ''' </summary>
    Public Sub PopulateDates(ByVal sPaymentTerms)
        Dim iDs As DataTable = New DataTable
        Dim DB As New BasePage
        Dim sSQL As String = ""

        ' Putting today into these boxes first lets the CDate calls below parse them without
        ' failing on empty or non-date text.
        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        ' Single quotes in the code are doubled so the value stays inside the SQL string literal.
        sSQL = "select DueDateBasedOn, " &
            "       StartMonths, " &
            "       StartDays From paymentterms i where paymentTypeCode = '" & Replace(Trim(sPaymentTerms), "'", "''") & "' "

        iDs = DB.GetSQLQuery(sSQL, Session("dbName"))

        For Each r In iDs.Rows
            If r("DueDateBasedOn") = "Document Date" Then
                ' CDbl needs a numeric value in StartMonths and StartDays; a DBNull there raises
                ' an error instead of being read as zero. Only positive offsets are applied, so
                ' zero or negative offsets leave the delivery date as it was.
                If CDbl(r("StartMonths")) > 0 Then
                    ' DateAdd by months clamps to the last valid day, so a document date of 01/31
                    ' plus 1 month gives 02/28, or 02/29 in a leap year.
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                End If

                ' This check runs after the month check, so when both offsets are set, the days
                ' are added onto the months result. StartMonths 1 and StartDays 10 give base plus
                ' 1 month and 10 days.
                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                End If
            ElseIf r("DueDateBasedOn") = "Posting Date" Then
                ' Same month-then-day order as the Document Date branch, but the base is the
                ' posting date in txtTransDate.
                If CDbl(r("StartMonths")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                End If

                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                End If
            ElseIf r("DueDateBasedOn") = "System Date" Then
                ' The base is the server's current time, read again by each Now call. When only
                ' StartDays is positive, 10 days are added to today.
                If CDbl(r("StartMonths")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), Now()), "MM/dd/yyyy")
                End If

                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now())), "MM/dd/yyyy")
                End If
            End If

            ' Leaves after the first row, so any duplicate term codes beyond the first are
            ' ignored.
            Exit For
        Next
    End Sub


    ''' <summary>
    ''' The search runs on the text in txtFindTransNo. Registering ShowCopyFrom makes the browser
    ''' reopen the copy-from popup once the postback finishes.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)

    End Sub

    ''' <summary>
    ''' Does the same search and popup reopen as the search button.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)

    End Sub

    ''' <summary>
    ''' Lists Open receipts for the vendor in txtVendorCode whose transNo contains the search text.
    ''' An empty search gives LIKE '%%', which matches every open receipt. The vendor name box is
    ''' echoed back as a constant column, so each grid row shows it. The newest receipts come first.
    ''' </summary>
    Public Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim iDs As DataTable = New DataTable
        Dim DB As New BasePage
        Dim sSQL As String = ""

        sSQL = "select transNo, " &
                "       ifnull(VendorRefNo, '') as refno, " &
                "       date_format(transdate,'%m/%d/%Y') as transdate, " &
                "       '" & SqlText(txtVendorName.Text) & "' as Vendorname " &
                "From grpoh  where Vendorcode = '" & SqlText(txtVendorCode.Text) & "' " &
                "   and `status` = 'Open' " &
                "   and transNo like '%" & SqlText(Trim(mTransNo).Replace("\", "\\")) & "%' " &
                "Order by grpoh.transDate desc, transNo desc"

        iDs = DB.GetSQLQuery(sSQL, Session("dbName"))

        ' The selection handler reads Cells(0) of the chosen row as the receipt number, so the
        ' grid's first column has to remain transNo.
        gvCopyFrom.DataSource = iDs
        gvCopyFrom.DataBind()
    End Sub

    ''' <summary>
    ''' Copies the chosen receipt into the draft invoice: first its lines, then its header values
    ''' into the form, then a reload of the page.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim sSQL As String = ""
        Dim DB As New BasePage
        Dim iDs As DataTable = New DataTable
        Dim iDsL As DataTable = New DataTable
        Dim mTransNo As String = ""

        mTransNo = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are read, in the order they were added, so fully
        ' invoiced receipt lines are skipped.
        sSQL = "select p.itemcd, " &
                "       p.itemcd, " &
                "       p.itemnm, " &
                "       p.openqty, " &
                "       p.uomCode, " &
                "       p.unitprice, " &
                "       p.currencyCode, " &
                "       p.exchangeRate, " &
                "       p.qty, " &
                "       p.grpolID, " &
                "       p.lnstatus, " &
                "       p.wrhse, " &
                "       p.UoMCode, " &
                "       ifnull(p.discount, 0) as discount, " &
                "      ifnull(p.discountAmount, 0) as discountAmount, " &
                "      ifnull(p.WarrntTmpl, '') as WarrntTmpl, " &
                "      p.inventoryUOM, " &
                "       ifnull(p.ItemsPerUnit,1) as ItemsPerUnit, " &
                "       p.taxCode, " &
                "       p.taxAmount, " &
                "       p.lineTotalLocal, " &
                "       p.lineCurrency, " &
                "       p.lineTotalForeign, " &
                "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                "       ifnull(p.bomID,0) as bomID, " &
                "       ifnull(p.bomClass,'') as bomClass, " &
                "       ifnull(p.vatinc,'N') as vatinc, " &
                "       ifnull(ocrCode,'') as ocrCode, " &
                "       ifnull(ocrCode2,'') as ocrCode2, " &
                "       ifnull(ocrCode3,'') as ocrCode3, " &
                "       ifnull(ocrCode4,'') as ocrCode4, " &
                "       ifnull(ocrCode5,'') as ocrCode5 " &
                "From grpol p Left Join Item I on p.itemcd = I.itmcode " &
                "where p.transno='" & Replace(mTransNo, "'", "''") & "' and p.openqty > 0 " &
                "Order by p.dtAdded "

        iDsL = DB.GetSQLQuery(sSQL, Session("dbName"))

        ' Each copied line gets an empty transno and serno set to the item code. Its qty comes
        ' from openqty, not qty, so a receipt line of 10 with 4 still open is copied as 4.
        ' basedFrom 'GRPO', basedTransNo and basedLineID (the grpolID) record which receipt line
        ' it came from.
        For Each r In iDsL.Rows
            sSQL = "Insert Into apinvoicel ( " &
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
                    " discountAmount, " &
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
                    " ) Values ( " &
                    " '', " &
                    " '" & SqlText(Session("brcode")) & "', " &
                    " '" & SqlText(Session("usercd")) & "', " &
                    " '" & SqlText(Trim(r("itemcd"))) & "', " &
                    " '" & SqlText(Trim(r("itemcd"))) & "', " &
                    " '" & SqlText(Trim(r("itemnm"))) & "', " &
                    " '" & CDbl(r("unitprice")) & "', " &
                    " '" & SqlText(r("currencyCode")) & "', " &
                    " '" & CDbl(r("exchangeRate")) & "', " &
                    " '" & CDbl(r("openqty")) & "', " &
                    " '', " &
                    " '" & SqlText(r("wrhse")) & "', " &
                    " '" & SqlText(r("UoMCode")) & "', " &
                    " '" & SqlText(r("discount")) & "', " &
                    " '" & SqlText(r("discountAmount")) & "', " &
                    " '" & SqlText(r("WarrntTmpl")) & "', " &
                    " '" & SqlText(r("inventoryUOM")) & "', " &
                    " '" & SqlText(r("ItemsPerUnit")) & "', " &
                    " '" & SqlText(r("taxCode")) & "', " &
                    " '" & SqlText(r("taxAmount")) & "', " &
                    " '" & SqlText(r("lineTotalLocal")) & "', " &
                    " '" & SqlText(r("lineCurrency")) & "', " &
                    " '" & SqlText(r("lineTotalForeign")) & "', " &
                    " 'GRPO', " &
                    " '" & SqlText(mTransNo) & "', " &
                    " '" & SqlText(r("grpolID")) & "', " &
                    " '" & SqlText(r("bomID")) & "', " &
                    " '" & SqlText(r("bomClass")) & "', " &
                    " '" & SqlText(r("vatinc")) & "', " &
                    " '" & SqlText(r("ocrCode")) & "', " &
                    " '" & SqlText(r("ocrCode2")) & "', " &
                    " '" & SqlText(r("ocrCode3")) & "', " &
                    " '" & SqlText(r("ocrCode4")) & "', " &
                    " '" & SqlText(r("ocrCode5")) & "' " &
                    " ) "

            ' The inserts run one at a time, so an error partway leaves the lines already inserted
            ' in the table.
            DB.RunSQL(sSQL, Session("dbName"))
        Next

        ' The vendor name comes through a left join, so a receipt whose vendor code has no Vendor
        ' row shows an empty name. amountBalance repeats totalPaymentDue under a second name.
        sSQL = "select    transno, " &
                "   brcode, " &
                "   status, " &
                "   transDate, " &
                "   remarks, " &
                "   deliveryDate, " &
                "   docType, " &
                "   documentDate, " &
                "   Vendorcode, " &
                "   ifnull(v.Vendorname,'') as Vendorname, " &
                "   ifnull(p.exchangeRate,'0') as exchangeRate, " &
                "   ifnull(p.currencyCode,'') as currencyCode, " &
                "   p.paymentTerms, " &
                "   VendorRefNo, " &
                "   totalBeforeDiscount, " &
                "   discount, " &
                "   freight, " &
                "   tax, " &
                "   buyer, " &
                "   totalPaymentDue, " &
                "   totalPaymentDue as amountBalance From grpoh p Left Join Vendor V on p.Vendorcode = V.code Where p.transno='" & Replace(Trim(mTransNo), "'", "''") & "'"

        iDs = DB.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first header row is used. Remarks are replaced with "Based From: " and the
        ' receipt number, for example "Based From: GR-0005".
        For Each r In iDs.Rows
            txtRemarks.Text = "Based From: " & mTransNo
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = r("Vendorcode")
            txtVendorName.Text = r("Vendorname")
            txtVendorRefNo.Text = Convert.ToString(r("VendorRefNo"))
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            ' Tax is copied as the raw value, while the other totals are formatted with two
            ' decimals.
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboCurrency.SelectedValue = r("currencyCode")
            txtExchangeRate.Text = FormatPrice(r("exchangeRate"))
            cboDocType.SelectedValue = r("docType")
            Exit For
        Next

        ' Session is saved before the redirect, because Response.Redirect ends the current
        ' response and no code after it runs. Redirecting to the same URL reloads the page with a
        ' GET, so refreshing the browser does not repeat the inserts.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing or DBNull into an empty string. EscapeString escapes quotes
    ''' and backslashes, so the result only works when placed inside a quoted MySQL string literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function


End Class
