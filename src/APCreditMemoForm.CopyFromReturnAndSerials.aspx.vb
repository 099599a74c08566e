' When a goods return is picked from the grid, its open lines are copied into AP credit memo
' lines, and the serial records of each copied line are duplicated under the new line's id with
' the module tag APCM. The return's header values then fill the form's fields. Data moves in this
' order: read the return lines, insert each memo line, read back its new id, copy that line's
' serials, load the header, save the session, and redirect to the same URL. PopulateSerial lists
' the active APCM serials for one item and transaction in gvSerial, and enables or disables the
' add-serial button by comparing the serial count with the quantity box. Every text value placed
' in SQL passes through SqlString, which escapes it.
Imports System.Drawing
Imports QCore
Imports System.Data
Imports System.Net.Mail
Imports MySql.Data.MySqlClient
Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

#Region "Events"

#Region "GridView"
#Region "GridView Copy From Return"
    ''' <summary>
    ''' Runs when a row of the copy-from-return grid is selected, and turns the chosen goods return
    ''' into credit memo data before the page reloads.
    ''' </summary>
    Protected Sub OnSelectedCopyFromReturnIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCopyFromReturn.SelectedIndexChanged
        ''''''''''''''''''''''
        'Update Session Data '
        ''''''''''''''''''''''
        Dim mySQL As String = ""
        Dim v As New BasePage
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        Dim mTransNo As String = ""
        ' The return number is the text of the selected row's first cell. Every query below
        ' filters on it.
        mTransNo = gvCopyFromReturn.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are copied. Currency and rate are fixed to PHP and 1.
        ' Each line total is openqty times unitprice, so openqty 3 and unitprice 5 give 15.
        mySQL = "select p.itemcd, " & _
                "       p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.openqty, " & _
                "       p.uomCode, " & _
                "       p.unitprice, " & _
                "       'PHP' as currencyCode, " & _
                "       1 as exchangeRate, " & _
                "       p.qty, " & _
                "       p.lnstatus, " & _
                "       p.wrhse, " & _
                "       p.grlID, " & _
                "       p.UoMCode, " & _
                "       '0' as discount, " & _
                "       ifnull(i.inventoryUOM,'') as inventoryUOM, " & _
                "       p.ItemsPerUnit, " & _
                "       '' as taxCode, " & _
                "       '0' as taxAmount, " & _
                "       (p.openqty * p.unitprice) as lineTotalLocal, " & _
                "       'PHP' as lineCurrency, " & _
                "       (p.openqty * p.unitprice) as lineTotalForeign, " & _
                "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
                "       ifnull(p.bomID,0) as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass, " & _
                "       'N' as vatinc, " & _
                "       ifnull(ocrCode,'') as ocrCode, " & _
                "       ifnull(ocrCode2,'') as ocrCode2, " & _
                "       ifnull(ocrCode3,'') as ocrCode3, " & _
                "       ifnull(ocrCode4,'') as ocrCode4, " & _
                "       ifnull(ocrCode5,'') as ocrCode5 " & _
                "From goodsreturnl p " & _
                "Left outer Join Item I on p.itemcd = I.itmcode " & _
                "where p.transno='" & SqlString(mTransNo) & "' " & _
                "and p.openqty > 0 " & _
                "Order by p.dtAdded "
        ' These return lines drive the outer copy loop, with one memo line inserted for each row.
        dt2 = v.GetSQLQuery(mySQL, Session.Item("dbName"))
        ' For Each takes its enumerator from dt2.Rows once. Reassigning dt2 to the serial query
        ' further down does not change which rows the outer loop visits.
        For Each r In dt2.Rows
            ' The inserted qty is the return's openqty, not its qty. basedFrom 'G.RETURN',
            ' basedTransNo and basedLineID (the return line's grlID) link the memo line back to
            ' its source. Numeric fields go in through CDbl, not SqlString, so a unitprice of 5 is
            ' written as '5'.
            mySQL = "Insert Into apcreditmemol ( transno,  brcode,  usercd,  serno,  itemcd, " & _
                    " itemnm,  unitprice,  currencyCode,  exchangeRate,  qty,  lnstatus, " & _
                    " wrhse,  UoMCode,  discount,  inventoryUOM,  ItemsPerUnit, " & _
                    " taxCode,  taxAmount,  lineTotalLocal,  lineCurrency,  lineTotalForeign, " & _
                    " basedFrom,  basedTransNo,  basedLineID,  bomID,  bomClass, " & _
                    " wTax,  WtaxAmount,  vatinc,  ocrCode,  ocrCode2, " & _
                    " ocrCode3,  ocrCode4,  ocrCode5 " & _
                    " ) " & _
                    "Values (  '',  '" & SqlString(Session.Item("brcode")) & "', " & _
                    " '" & SqlString(Session.Item("usercd")) & "', " & _
                    " '" & SqlString(Trim(r("itemcd"))) & "', " & _
                    " '" & SqlString(Trim(r("itemcd"))) & "', " & _
                    " '" & SqlString(Trim(r("itemnm"))) & "', " & _
                    " '" & CDbl(r("unitprice")) & "', " & _
                    " '" & SqlString(r("currencyCode")) & "', " & _
                    " '" & CDbl(r("exchangeRate")) & "', " & _
                    " '" & CDbl(r("openqty")) & "', " & _
                    " '', " & _
                    " '" & SqlString(r("wrhse")) & "', " & _
                    " '" & SqlString(r("UoMCode")) & "', " & _
                    " '" & SqlString(r("discount")) & "', " & _
                    " '" & SqlString(r("inventoryUOM")) & "', " & _
                    " '" & SqlString(r("ItemsPerUnit")) & "', " & _
                    " '" & SqlString(r("taxCode")) & "', " & _
                    " '" & SqlString(r("taxAmount")) & "', " & _
                    " '" & SqlString(r("lineTotalLocal")) & "', " & _
                    " '" & SqlString(r("lineCurrency")) & "', " & _
                    " '" & SqlString(r("lineTotalForeign")) & "', " & _
                    " 'G.RETURN', " & _
                    " '" & SqlString(mTransNo) & "', " & _
                    " '" & SqlString(r("grlID")) & "', " & _
                    " '" & SqlString(r("bomID")) & "', " & _
                    " '" & SqlString(r("bomClass")) & "', " & _
                    " '', " & _
                    " '0', " & _
                    " '" & SqlString(r("vatinc")) & "', " & _
                    " '" & SqlString(r("ocrCode")) & "', " & _
                    " '" & SqlString(r("ocrCode2")) & "', " & _
                    " '" & SqlString(r("ocrCode3")) & "', " & _
                    " '" & SqlString(r("ocrCode4")) & "', " & _
                    " '" & SqlString(r("ocrCode5")) & "' " & _
                    " ) "

            'loop for serial

            Dim invlID As Double = 0
            Dim dt3 As New DataTable
            ' The new line's id is read with LAST_INSERT_ID() in the same batch as the insert, so it
            ' comes from the same connection.
            mySQL = mySQL & "; Select LAST_INSERT_ID() as invlID"
            ' The insert and the id query run in one GetSQLQuery call, and the returned table
            ' holds the new line's id.
            dt3 = v.GetSQLQuery(mySQL, Session.Item("dbName"))
            ' If no row comes back, invlID stays 0 and the copied serials would be filed under id
            ' 0.
            For Each r3 In dt3.Rows
                invlID = r3("invlID")
            Next

            ' The serials copied are those recorded against this return number and this specific
            ' return line, matched on LID = grlID.
            mySQL = "select p.serialNo, " & _
                    "       p.itemcode, " & _
                    "       p.qty From serialtrans p where p.transno='" & SqlString(mTransNo) & "'  " & _
                    "     and p.LID = '" & SqlString(r("grlID")) & "' " & _
                    "Order by p.dtAdded "
            dt2 = v.GetSQLQuery(mySQL, Session.Item("dbName"))
            For Each rs In dt2.Rows
                ' Each serial copy is filed under the new memo line's id, tagged 'APCM', with a
                ' blank transNo and marked active. remqty and qty both take the source qty, so a
                ' source qty of 2 gives remqty 2 and qty 2.
                mySQL = "Insert Into serialtrans ( LID,  fromModule,  transNo,  itemcode,  serialNo, " & _
                        " remqty,  qty,  addedByuser,  dtAdded,  isActive " & _
                        " ) " & _
                        "Values (  '" & invlID & "', " & _
                        " 'APCM', " & _
                        " '', " & _
                        " '" & SqlString(Trim(rs("itemcode"))) & "', " & _
                        " '" & SqlString(Trim(rs("serialNo"))) & "', " & _
                        " '" & CDbl(rs("qty")) & "', " & _
                        " '" & CDbl(rs("qty")) & "', " & _
                        " '" & SqlString(Session.Item("usercd")) & "', " & _
                        " now(), " & _
                        " '1' " & _
                        " ) "
                ' Each serial row is inserted with its own RunSQL call. These inserts are
                ' independent of each other, so a failure stops the loop partway through.
                v.RunSQL(mySQL, Session.Item("dbName"))
            Next
        Next

        ' The header query pins the exchange rate to '1' and the currency to 'PHP' instead of
        ' reading them from the return. amountBalance is simply a copy of totalPaymentDue.
        mySQL = "select    transno,    brcode,    status,    transDate,    remarks,    deliveryDate,    docType,    documentDate,    vendorcode,    ifnull(v.vendorname,'') as vendorname,    /*ifnull(p.exchangeRate,'0') as exchangeRate,*/    /*ifnull(p.currencyCode,'') as currencyCode,*/    '1' as exchangeRate,    'PHP' as currencyCode,    p.paymentTerms,    vendorRefNo,    totalBeforeDiscount,    discount,    ifnull(freight,0) as freight,    tax,    buyer,    totalPaymentDue,    totalPaymentDue as amountBalance From goodsreturnh p Left Join vendor V on p.vendorcode = V.code Where p.transno='" & SqlString(Trim(mTransNo)) & "'"
        dt = v.GetSQLQuery(mySQL, Session.Item("dbName"))
        For Each r3 In dt.Rows
            ' Any remarks already typed are replaced with a reference to the source return number.
            txtRemarks.Text = "Based From: " & mTransNo
            txtDeliveryDate.Text = Format(CDate(r3("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r3("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = r3("vendorcode")
            txtVendorName.Text = r3("vendorname")
            txtVendorRefNo.Text = r3("vendorRefNo")
            ' Amounts are shown with two decimals, so 1234.5 appears as 1,234.50.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r3("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r3("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r3("freight")), 2)
            ' Tax is copied as stored, without the two-decimal formatting used for the other
            ' amounts.
            txtTax.Text = r3("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r3("totalPaymentDue")), 2)
            cboPaymentTerms.SelectedValue = r3("paymentTerms")
            cboCurrency.SelectedValue = r3("currencyCode")
            txtExchangeRate.Text = FormatPrice(r3("exchangeRate"))
            cboDocType.SelectedValue = r3("docType")
            'show only the first row
            Exit For
        Next

        ' The form state is saved before redirecting because the redirect starts a fresh GET
        ' request that rebuilds the page from session. By default Response.Redirect also ends the
        ' current response, so nothing after it runs.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri())
    End Sub
#End Region
#End Region

#Region "Buttons"

#End Region

#Region "TextBox"

#End Region

#Region "DropDownList"

#End Region
#End Region

#Region "Functions"
#Region "Populate Serial No and expiration date"
    ''' <summary>
    ''' Fills the serial grid for one item of one transaction, counting only active rows tagged
    ''' 'APCM'. Expiration dates come back already formatted as mm/dd/yyyy by MySQL.
    ''' </summary>
    Public Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim dt As New DataTable
        Dim v As New BasePage
        Dim mySQL As String = ""

        mySQL = "select serialNo, " & _
        "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " & _
        "From serialtrans  " & _
        "where itemcode = '" & SqlString(mItemCode) & "'  " & _
        "  and isActive = '1'  " & _
        "  and fromModule = 'APCM'  " & _
        "  and transNo = '" & SqlString(Trim(mTransNo)) & "' " & _
        "Order by serialNo, dtAdded"
        dt = v.GetSQLQuery(mySQL, Session.Item("dbName"))
        gvSerial.DataSource = dt
        gvSerial.DataBind()
        ' Grid column 2 is shown only while the session transNo is empty, and is hidden otherwise.
        If Session.Item("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If
        ' The row count is compared with the quantity text after VB converts the text to a number.
        ' With 3 serials and a quantity of "3", the add button is disabled. Text that is not
        ' numeric makes the conversion throw.
        If dt.Rows.Count = txtItemQtyPop.Text Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull. Any other value is converted to text and
    ''' escaped with MySqlHelper.EscapeString, so quotes inside it cannot close the surrounding SQL
    ''' literal.
    ''' </summary>
    Private Shared Function SqlString(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return MySqlHelper.EscapeString(value.ToString())
    End Function
#End Region
#End Region
End Class
