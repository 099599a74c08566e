Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json

Partial Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

#Region "Function"
    ''' <summary>
    ''' Posts the current goods receipt inside one transaction. transNo is ByRef and returns the
    ''' number the document was saved under.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)
        ' BasePage is created here only to supply the connection below. Nothing else in this
        ' method calls it.
        Dim bp As New BasePage
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        ' allowLoop starts as True, so the number check in the loop runs at least once. This holds
        ' even for a draft whose number was generated just before.
        Dim allowLoop As Boolean = True
        ' One connection, one command and one adapter variable serve every statement of the
        ' posting. The adapter is rebuilt from the same command before each read, so each Fill
        ' runs with the command's current text, transaction and timeout.
        Dim mySqlConn As New MySqlConnection
        Dim sqlComm As New MySqlCommand
        Dim mySqlTrans As MySqlTransaction
        Dim sqlDa As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim oEASyNP As Long = 0
        ' The database is chosen per request from the dbName session value, so the posting writes
        ' into whichever database the user's session points at.
        mySqlConn = bp.GetConnection(Session("dbName"))
        ' The connection must be open before BeginTransaction. If Open throws, no transaction
        ' exists yet, and because this line comes before the outer Try, the exception leaves the
        ' method unhandled.
        mySqlConn.Open()
        ' Serializable isolation: in MySQL InnoDB, plain selects inside this transaction take
        ' shared locks that are held until commit or rollback. This covers the number check and
        ' the stock and open-quantity reads below.
        mySqlTrans = mySqlConn.BeginTransaction(IsolationLevel.Serializable)
        ' Attaching the transaction to the shared command once is what puts every later read and
        ' write into the same unit of work. That includes the adapter fills, and the unit is
        ' committed or rolled back as a whole.
        With sqlComm
            .Connection = mySqlConn
            .Transaction = mySqlTrans
        End With
        ' The outer Try covers work that happens before the inner Try, such as number generation
        ' and the uniqueness select. Failures there roll back and rethrow to the caller. Failures
        ' inside the inner Try are shown in a popup and are not rethrown.
        Try
        ' Only the Draft status regenerates the number at this point. For any other status the
        ' incoming transNo is checked as it is, and the insert path below replaces it with a new
        ' number.
        If Session("stat") = "Draft" Then
            ' A draft gets a fresh number before the uniqueness check below.
            transNo = New Utilities().GenerateNumber("GRPO", Session("brcode"), "grpoh", Session("dbname"), Session("usercd"), False)
        End If
        ' Repeats until a number not yet in grpoh is found. The loop ends only through the Else
        ' branch, which clears allowLoop before the Try, so a failed save is not retried.
        Do While allowLoop = True
            ' A new DataSet on each pass keeps Tables(0) bound to this pass's select and never to
            ' a table left over from a previous pass.
            Dim sqlDs0 As New DataSet
            sqlStr = "Select * From grpoh where transNo = '" & Trim(transNo) & "'"
            sqlComm.CommandText = sqlStr
            ' The timeout stays on the shared command for every later statement.
            sqlComm.CommandTimeout = 360
            ' CommandTimeout is in seconds, so every statement on this command may run for up to
            ' 360 seconds before the provider gives up.
            sqlDa = New MySqlDataAdapter(sqlComm)
            ' Only whether a row exists matters here. None of the selected columns are read.
            sqlDa.Fill(sqlDs0)
            dt = sqlDs0.Tables(0)
            If dt.Rows.Count > 0 Then
                allowLoop = True
                ' The regenerated number is checked on the next pass. The loop therefore repeats
                ' for as long as GenerateNumber keeps returning numbers that already exist in
                ' grpoh.
                transNo = New Utilities().GenerateNumber("GRPO", Session("brcode"), "grpoh", Session("dbname"), Session("usercd"), False)
            Else
                allowLoop = False
                ' This inner Try decides the outcome of the writing pass. It either commits and
                ' refreshes the page, or rolls back and shows the error, and it never rethrows.
                Try
                    ' Defaults are written back to the controls, so the header and the rows built
                    ' later read the same currency and rate.
                    If cboCurrency.SelectedValue = "" Then cboCurrency.SelectedValue = "PHP"
                    If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
                    ' An existing draft is updated in place, found by draftNo, and receives the
                    ' posted number. Every other case inserts a new header.
                    If Session("stat") = "Draft" And Session("grpotransNo") <> "" Then
                        ' VB's And evaluates both sides, and a missing grpotransNo session value
                        ' compares equal to an empty string, so it takes the insert path. The
                        ' dates pass through CDate and the amounts through CDbl while this text is
                        ' built. A blank or non-numeric box, such as an empty discount, throws
                        ' here, and the inner Catch rolls back. Both totalBeforeDiscount and
                        ' totalPaymentDue take txtTotalPaymentDue.
                        sqlStr = "Update grpoh " &
                                    "Set " &
                                    "   transno = '" & transNo & "', " &
                                    "   brcode = '" & Session("brcode") & "', " &
                                    "   status = 'Open', " &
                                    "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                    "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                    "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                                    "   vendorcode = @vendorCode, " &
                                    "   doctype = @docType, " &
                                    "   vendorRefNo = @vendorRefNo, " &
                                    "   remarks = @remarks, " &
                                    "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    "   discount = '" & CDbl(txtDiscount.Text) & "', " &
                                    "   freight = '" & CDbl(txtFreight.Text) & "', " &
                                    "   tax = '" & CDbl(txtTax.Text) & "', " &
                                    "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    "   buyer = @buyer, " &
                                    "   PurchaseRequisition = @purchaseRequisition, " &
                                    "   PurchaseOrderReference = @purchaseOrderReference, " &
                                    "   paymentTerms = @paymentTerms, " &
                                    "   receivingSlip = @receivingSlip, " &
                                    "   currencyCode = @currencyCode, " &
                                    "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " &
                                    "   dtLastModified  = now(), " &
                                    "   lastModifiedByUser = '" & Session("usercd") & "' " &
                                    " where draftNo = '" & Trim(Session("grpotransNo")) & "' "
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = CommandType.Text
                        ' One command object serves every statement. Parameters are cleared before
                        ' and after, so none carry into the concatenated statements that follow.
                        sqlComm.Parameters.Clear()
                        ' The ten @ placeholders in the update text are filled from these values
                        ' by name. AddWithValue takes each parameter's type from the .NET value,
                        ' which is a string in every case here.
                        sqlComm.Parameters.AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                        sqlComm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                        sqlComm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        sqlComm.Parameters.AddWithValue("@buyer", txtBuyer.Text)
                        sqlComm.Parameters.AddWithValue("@purchaseRequisition", txtPurchaseRequisition.Text)
                        sqlComm.Parameters.AddWithValue("@purchaseOrderReference", txtPurchaseOrderReference.Text)
                        sqlComm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@receivingSlip", txtReceivingSlip.Text)
                        sqlComm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        ' If no grpoh row has this draftNo, the update changes nothing and raises
                        ' no error. The line and serial updates below still run.
                        sqlComm.ExecuteNonQuery()
                        sqlComm.Parameters.Clear()
                        ' Only this user's lines under the draft number move to the posted number;
                        ' openqty is reset to qty.
                        sqlStr = "Update grpol set " &
                                 "   transNo = '" & transNo & "', " &
                                 "   openqty=qty," &
                                 "   lnstatus='POSTED' " &
                                 " where transno='" & Trim(Session("grpotransNo")) & "'" &
                                 "       and usercd='" & Session("usercd") & "'"
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = CommandType.Text
                        ' Lines staged by other users under the same draft number keep the draft
                        ' number. They are also left out of the read-back further down, because
                        ' that read selects only by the posted number.
                        sqlComm.ExecuteNonQuery()
                        ' Serial rows must carry the posted number before the serial lookup
                        ' further down, which selects by transNo and line ID. Rows holding the
                        ' draft number or no number are taken over, limited to this user's active
                        ' GRPO rows.
                        sqlStr = "Update serialtrans set " &
                                    "   transno='" & Trim(transNo) & "' " &
                                    " where (transno='' or transNo = '" & Trim(Session("grpotransNo")) & "')" &
                                    "       and fromModule = 'GRPO'" &
                                    "       and isActive = '1' " &
                                    "       and addedByUser='" & Session("usercd") & "'"
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = CommandType.Text
                        sqlComm.ExecuteNonQuery()
                    Else
                        ' The inserted header and lines use this newly generated number, not the
                        ' one the loop just checked against grpoh.
                        transNo = New Utilities().GenerateNumber("GRPO", Session("brcode"), "grpoh", Session("dbname"), Session("usercd"), True)
                        ' The header is inserted with status Open and dtAdded from the server
                        ' clock. The same CDate and CDbl conversions as on the update path apply,
                        ' so an invalid date or amount throws before this statement is sent.
                        sqlStr = "Insert Into grpoh ( " &
                                    " transno, " &
                                    " brcode, " &
                                    " status, " &
                                    " transDate, " &
                                    " deliveryDate, " &
                                    " documentDate, " &
                                    " vendorcode, " &
                                    " doctype, " &
                                    " vendorRefNo, " &
                                    " remarks, " &
                                    " totalBeforeDiscount, " &
                                    " discount, " &
                                    " freight, " &
                                    " tax, " &
                                    " totalPaymentDue, " &
                                    " buyer, " &
                                    " PurchaseRequisition, " &
                                    " PurchaseOrderReference, " &
                                    " paymentTerms, " &
                                    " receivingSlip, " &
                                    " currencyCode, " &
                                    " exchangeRate, " &
                                    " dtAdded, " &
                                    " addedByuser " &
                                    " ) " &
                                    "Values ( " &
                                    " '" & Trim(transNo) & "', " &
                                    " '" & Session("brcode") & "', " &
                                    " 'Open', " &
                                    " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                    " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                    " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                                    " @vendorCode, " &
                                    " @docType, " &
                                    " @vendorRefNo, " &
                                    " @remarks, " &
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    " '" & CDbl(txtDiscount.Text) & "', " &
                                    " '" & CDbl(txtFreight.Text) & "', " &
                                    " '" & CDbl(txtTax.Text) & "', " &
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    " @buyer, " &
                                    " @purchaseRequisition, " &
                                    " @purchaseOrderReference, " &
                                    " @paymentTerms, " &
                                    " @receivingSlip, " &
                                    " @currencyCode, " &
                                    " '" & CDbl(txtExchangeRate.Text) & "', " &
                                    " now(), " &
                                    " '" & Session("usercd") & "' " &
                                    " ) "
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = CommandType.Text
                        sqlComm.Parameters.Clear()
                        sqlComm.Parameters.AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                        sqlComm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                        sqlComm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        sqlComm.Parameters.AddWithValue("@buyer", txtBuyer.Text)
                        sqlComm.Parameters.AddWithValue("@purchaseRequisition", txtPurchaseRequisition.Text)
                        sqlComm.Parameters.AddWithValue("@purchaseOrderReference", txtPurchaseOrderReference.Text)
                        sqlComm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@receivingSlip", txtReceivingSlip.Text)
                        sqlComm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        sqlComm.ExecuteNonQuery()
                        sqlComm.Parameters.Clear()
                        ' Attaches every line this user staged in this branch that has no number
                        ' and no status yet; openqty starts equal to qty.
                        sqlStr = "Update grpol set " &
                                 "   transno='" & Trim(transNo) & "', " &
                                 "   openqty=qty," &
                                 "   lnstatus='POSTED' " &
                                 " where transno='' " &
                                 "       and lnstatus='' " &
                                 "       and brcode='" & Session("brcode") & "'" &
                                "       and usercd='" & Session("usercd") & "'"
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = CommandType.Text
                        ' If the user has no staged lines, the header is still inserted. The
                        ' read-back below then returns no rows, so the posting commits a header
                        ' with no lines, stock or movements.
                        sqlComm.ExecuteNonQuery()
                        ' Unlike the lines above, serial rows are not limited by branch; every
                        ' unnumbered active GRPO row of this user is attached.
                        sqlStr = "Update serialtrans set " &
                                    "   transno='" & Trim(transNo) & "' " &
                                    " where transno='' " &
                                    "        and fromModule = 'GRPO' " &
                                    "       and isActive = '1' " &
                                    "       and addedByUser='" & Session("usercd") & "'"
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = CommandType.Text
                        sqlComm.ExecuteNonQuery()
                    End If
                    Dim dt1 As New DataTable
                    Dim dt2 As New DataTable
                    ' Reads back only lines that now carry the posted number. A missing source
                    ' line ID becomes '0', a missing itemsperunit becomes 1, and an item absent
                    ' from Item gets ManageItemBy 'NONE', which skips serial handling.
                    sqlStr = " Select t.qty, t.wrhse, t.grpolID, " &
                    "        t.serNo, " &
                    "        ifnull(t.basedFrom,'') as basedFrom, " &
                    "        ifnull(t.basedLineID,'0') as basedLineID, " &
                    "        ifnull(t.basedTransNo,'') as basedTransNo, " &
                    "        ifnull(t.wrhse,'') as wrhse, " &
                    "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " &
                    "        ifnull(i.itmnme,'') as itemname, " &
                    "        ifnull(t.unitPrice,'0') as unitPrice, " &
                    "        ifnull(t.itemsperunit,'1') as itemsperunit, " &
                    "        t.itemcd " &
                    " From grpol t " &
                    " Left outer Join Item i on t.itemcd=i.itmcode " &
                    " where transno='" & Trim(transNo) & "' "
                    ' The read-back reuses the shared command after its parameters were cleared,
                    ' so this select runs with no bound parameters.
                    sqlComm.CommandText = sqlStr
                    sqlComm.CommandTimeout = 360
                    sqlDa = New MySqlDataAdapter(sqlComm)
                    ' ds is filled only here, on the single pass that writes the document, so
                    ' Tables(0) holds exactly the lines carrying the posted number.
                    sqlDa.Fill(ds)
                    dt1 = ds.Tables(0)
                    ' Each line goes through four steps in this order: stock on hand, the source
                    ' document, the stock movement row, then any serial or batch rows. The order
                    ' matters because oPQty is captured in the stock step and used later by the
                    ' movement row.
                    For Each dtrow In dt1.Rows
                        ' oPQty stays 0 for Service lines and for items with no itemBranch row
                        ' yet. In both cases the movement row's beginQty is 0.
                        Dim oPQty As Double = 0
                        ' oEASy is the base-unit multiplier for this line, applied to onHand,
                        ' onOrder and the movement InQty. It defaults to 0, so Service documents
                        ' change none of them.
                        Dim oEASy As Double = 0
                        ' itemsperunit converts the line quantity to base units for stock: qty 3
                        ' with itemsperunit 12 adds 36 to onHand. For Service documents oEASy
                        ' stays 0, so onOrder reductions and the movement InQty come out as 0.
                        If cboDocType.SelectedValue <> "Service" Then
                            ' itemsperunit arrives as an object from the read-back, and assigning
                            ' it to a Double converts it. A value that cannot be read as a number
                            ' throws and rolls back the whole posting.
                            oEASy = dtrow("itemsperunit")
                        End If
                        If cboDocType.SelectedValue <> "Service" Then
                            '==========================================================CHECKS IF ITEM IS NEW OR NOT============================================================ 
                            Dim dds As New DataSet
                            Dim dd As New DataTable
                            ' The stock row is keyed by item, session branch and the line's
                            ' warehouse. Quotes in these three values are doubled before they go
                            ' into the text.
                            sqlStr = " Select itemcode, " &
                                    "         ifnull(onhand,0) as onhand " &
                                    " From itemBranch  " &
                                    " where itemcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "'" &
                                    "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" &
                                    "   and warehouse ='" & Replace(Trim(dtrow("wrhse")), "'", "''") & "' "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandTimeout = 360
                            sqlDa = New MySqlDataAdapter(sqlComm)
                            sqlDa.Fill(dds)
                            dd = dds.Tables(0)
                            ' There is no itemBranch row for this item, branch and warehouse yet.
                            ' It is created with the received base quantity as onHand, and oPQty
                            ' stays 0, so the movement begins at 0.
                            If dd.Rows.Count = 0 Then
                                ' The new stock row starts with isComitted and onOrder at 0 and
                                ' stat '1'. onHand is qty times oEASy, so qty 4 with itemsperunit
                                ' 6 stores 24.
                                sqlStr = "Insert into itemBranch ( " &
                                           " itemcode, " &
                                           " brcode, " &
                                           " warehouse, " &
                                           " onHand, " &
                                           " isComitted, " &
                                           " onOrder, " &
                                           " stat " &
                                           " ) " &
                                           "Values ( " &
                                           " '" & Replace(Trim(dtrow("itemcd")), "'", "''") & "', " &
                                           " '" & Session("brcode") & "', " &
                                           " '" & Replace(Trim(dtrow("wrhse")), "'", "''") & "', " &
                                           " '" & CDbl(dtrow("qty")) * oEASy & "', " &
                                           " '0', " &
                                           " '0', " &
                                           " '1' " &
                                           " ) "
                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandType = CommandType.Text
                                sqlComm.ExecuteNonQuery()
                            Else
                                ' Column 1 is onhand as read before this line's update, and it
                                ' becomes beginQty of the movement row. All lines share one
                                ' transaction, so a second line for the same item and warehouse
                                ' reads the stock already raised by the first, and the movement
                                ' rows chain.
                                oPQty = dd.Rows(0)(1)
                                ' onHand is raised by a database expression, not written from
                                ' oPQty. The increment therefore applies to whatever the row holds
                                ' when the statement runs, and oPQty serves only the movement row.
                                sqlStr = "Update itemBranch set " &
                                         "   onHand = (onHand + " & CDbl(dtrow("qty")) * oEASy & ") " &
                                         " where itemcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "'" &
                                         "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" &
                                         "   and warehouse ='" & Replace(Trim(dtrow("wrhse")), "'", "''") & "' "
                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandType = CommandType.Text
                                sqlComm.ExecuteNonQuery()
                            End If
                            '==========================================================CHECKS IF ITEM IS NEW OR NOT============================================================
                            sqlStr = "Update item set " &
                                     "   onHand = (onHand + " & CDbl(dtrow("qty")) * oEASy & ") " &
                                     " where itmcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "' "
                            ' The item-level total is raised by the same base quantity whether or
                            ' not the branch row already existed. If Item has no row for this
                            ' code, the update matches nothing and raises no error.
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = CommandType.Text
                            sqlComm.ExecuteNonQuery()
                        End If
                        ' Reset per line, so a line with no matching source row never reuses the
                        ' previous line's quantity.
                        Dim ocQty As Double = 0
                        ' A line whose basedFrom is empty, or is anything other than PO and
                        ' APRESERVE, skips source-document handling entirely. It goes straight to
                        ' the movement row with ocQty still 0.
                        If dtrow("basedFrom") = "PO" Then
                            '==========================================================based on po============================================================ 
                            Dim dds1 As New DataSet
                            Dim dd1 As New DataTable
                            ' The source line is found by its line ID and its document number. A
                            ' missing source line ID arrives from the read-back as '0', so only a
                            ' purchaseorderl row with polid '0' could match it.
                            sqlStr = " Select ifnull(itemcd,'') as itemcd, " &
                                        "        ifnull(wrhse,'') as wrhse, " &
                                        "        ifnull(openqty,'0') as openqty " &
                                        " From purchaseorderl  " &
                                        " where polid='" & Replace(Trim(dtrow("basedLineID")), "'", "''") & "'" &
                                        "   and transNo ='" & Replace(Trim(dtrow("basedTransNo")), "'", "''") & "'"
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandTimeout = 360
                            sqlDa = New MySqlDataAdapter(sqlComm)
                            sqlDa.Fill(dds1)
                            dd1 = dds1.Tables(0)
                            ' Each matching source row reduces onOrder. If more than one row
                            ' matched, ocQty ends with the last qualifying row's value, and only
                            ' that value is taken off openQty below.
                            For Each dtrow1 In dd1.Rows
                                ' Only source lines with both an item and a warehouse reduce
                                ' onOrder; otherwise ocQty stays 0.
                                If Trim(dtrow1("itemcd")) <> "" And Trim(dtrow1("wrhse")) <> "" Then
                                    ' ocQty is the smaller of the open and received quantities, so
                                    ' an over-receipt never reduces onOrder or openQty by more
                                    ' than was still open. Example: open 5, received 8,
                                    ' itemsperunit 12 gives ocQty 5, onOrder minus 60 and openQty
                                    ' minus 5.
                                    If CDbl(dtrow1("openqty")) < CDbl(dtrow("qty")) Then
                                        ocQty = dtrow1("openqty")
                                    Else
                                        ocQty = dtrow("qty")
                                    End If
                                    ' onOrder is reduced on the stock row of the receipt line's
                                    ' own item and warehouse. The source row's item and warehouse
                                    ' only decide whether the reduction happens. For Service
                                    ' documents oEASy is 0, so the amount subtracted is 0.
                                    sqlStr = "Update itemBranch set " &
                                             "   onOrder = (onOrder - " & ocQty * oEASy & ") " &
                                             " where itemcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "'" &
                                             "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" &
                                             "   and warehouse ='" & Replace(Trim(dtrow("wrhse")), "'", "''") & "' "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = CommandType.Text
                                    sqlComm.ExecuteNonQuery()
                                    ' The item-level onOrder falls by the same base quantity as
                                    ' the branch stock row just above.
                                    sqlStr = "Update item set " &
                                             "   onOrder = (onOrder - " & ocQty * oEASy & ") " &
                                             " where itmcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "' "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = CommandType.Text
                                    sqlComm.ExecuteNonQuery()
                                End If
                            Next
                            ' openQty is reduced in order units (ocQty unscaled), while onOrder
                            ' above was reduced in base units. If no source line was found, or it
                            ' lacks an item or warehouse, ocQty is still 0 and this changes
                            ' nothing. itemcd must also match the receipt line.
                            sqlStr = "Update purchaseorderl set " &
                                     "   openQty = (openQty - " & ocQty & ") " &
                                     " where itemcd=@itemCode" &
                                     "   and transNo =@basedTransNo" &
                                     "   and polid = @basedLineID "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = CommandType.Text
                            ' Parameters are cleared first and then bound by name. The clamp
                            ' statement that follows reuses these same three values, so they stay
                            ' on the command until it has run.
                            sqlComm.Parameters.Clear()
                            sqlComm.Parameters.AddWithValue("@itemCode", Trim(dtrow("itemcd")))
                            sqlComm.Parameters.AddWithValue("@basedTransNo", Trim(dtrow("basedTransNo")))
                            sqlComm.Parameters.AddWithValue("@basedLineID", CStr(dtrow("basedLineID")))
                            ' Worked example: open 5 and ocQty 5 leaves openQty 0. Open 3 and
                            ' received 2 gives ocQty 2 and leaves 1, so that line keeps the header
                            ' open.
                            sqlComm.ExecuteNonQuery()
                            ' Sets any negative openQty left by the subtraction to 0, so the
                            ' header sum below can reach 0.
                            sqlStr = "Update purchaseorderl set " &
                                     "   openQty = 0 " &
                                     " where itemcd=@itemCode" &
                                     "   and transNo =@basedTransNo" &
                                     "   and polid = @basedLineID " &
                                     "   and openQty < 0 "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = CommandType.Text
                            sqlComm.ExecuteNonQuery()
                            ' Clearing here keeps @itemCode and the other values off the command
                            ' for the concatenated header update and the movement insert that
                            ' follow.
                            sqlComm.Parameters.Clear()
                            ' The header closes only when openQty over all its lines sums to 0; a
                            ' header with no lines also counts as 0. Headers already Closed are
                            ' skipped. For the rest, dtClosed and closedByuser are written even
                            ' when the status stays Open.
                            sqlStr = "Update purchaseorderh set " &
                                     "   `status` = (Case ifnull((Select sum(openQty) " &
                                     "                           From purchaseorderl  " &
                                     "                           Where TransNo = '" & Replace(Trim(dtrow("basedTransNo")), "'", "''") & "'),0) " &
                                     "                   When 0 then 'Closed' " &
                                     "                   Else 'Open'" &
                                     "              End), " &
                                     "   dtClosed = now(), " &
                                     "   closedByuser = '" & Session("usercd") & "', " &
                                     "   closedFromModule = 'Goods Receipt Purchase Order' " &
                                     " where transNo ='" & Replace(Trim(dtrow("basedTransNo")), "'", "''") & "' " &
                                     "   and `status` <> 'Closed' "
                            ' The subquery reads purchaseorderl inside the same transaction, so it
                            ' sees the openQty just reduced and clamped. For example, two lines at
                            ' 0 and 2 sum to 2 and the header stays Open; once a later receipt
                            ' brings the second line to 0, the header closes.
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = CommandType.Text
                            sqlComm.ExecuteNonQuery()
                            '==========================================================based on po============================================================
                        ElseIf dtrow("basedFrom") = "APRESERVE" Then
                            '==========================================================based on APRESERVE============================================================ 
                            Dim dds1 As New DataSet
                            ' APRESERVE lines go through the same steps as PO lines, but against
                            ' apinvoicel and apinvoiceh. The source line is matched by id instead
                            ' of polid.
                            Dim dd1 As New DataTable
                            ' As with purchase orders, a missing source line ID arrives as '0' and
                            ' is compared against id as text.
                            sqlStr = " Select ifnull(itemcd,'') as itemcd, " &
                                        "        ifnull(wrhse,'') as wrhse, " &
                                        "        ifnull(openqty,'0') as openqty " &
                                        " From apinvoicel  " &
                                        " where id='" & Replace(Trim(dtrow("basedLineID")), "'", "''") & "'" &
                                        "   and transNo ='" & Replace(Trim(dtrow("basedTransNo")), "'", "''") & "'"
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandTimeout = 360
                            sqlDa = New MySqlDataAdapter(sqlComm)
                            sqlDa.Fill(dds1)
                            dd1 = dds1.Tables(0)
                            For Each dtrow1 In dd1.Rows
                                If Trim(dtrow1("itemcd")) <> "" And Trim(dtrow1("wrhse")) <> "" Then
                                    ' The same minimum rule as in the PO branch applies. An
                                    ' over-receipt reduces by the open quantity, and an
                                    ' under-receipt reduces by the received quantity.
                                    If CDbl(dtrow1("openqty")) < CDbl(dtrow("qty")) Then
                                        ocQty = dtrow1("openqty")
                                    Else
                                        ocQty = dtrow("qty")
                                    End If
                                    ' onOrder is again keyed by the receipt line's item and
                                    ' warehouse and reduced in base units, ocQty times oEASy.
                                    sqlStr = "Update itemBranch set " &
                                             "   onOrder = (onOrder - " & ocQty * oEASy & ") " &
                                             " where itemcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "'" &
                                             "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" &
                                             "   and warehouse ='" & Replace(Trim(dtrow("wrhse")), "'", "''") & "' "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = CommandType.Text
                                    sqlComm.ExecuteNonQuery()
                                    sqlStr = "Update item set " &
                                             "   onOrder = (onOrder - " & ocQty * oEASy & ") " &
                                             " where itmcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "' "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = CommandType.Text
                                    sqlComm.ExecuteNonQuery()
                                End If
                            Next
                            ' openQty on the invoice line falls by ocQty in order units. If no
                            ' source row qualified, ocQty is 0 and the row is unchanged.
                            sqlStr = "Update apinvoicel set " &
                                     "   openQty = (openQty - " & ocQty & ") " &
                                     " where itemcd=@itemCode" &
                                     "   and transNo =@basedTransNo" &
                                     "   and id = @basedLineID "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = CommandType.Text
                            sqlComm.Parameters.Clear()
                            sqlComm.Parameters.AddWithValue("@itemCode", Trim(dtrow("itemcd")))
                            sqlComm.Parameters.AddWithValue("@basedTransNo", Trim(dtrow("basedTransNo")))
                            sqlComm.Parameters.AddWithValue("@basedLineID", CStr(dtrow("basedLineID")))
                            sqlComm.ExecuteNonQuery()
                            ' After the subtraction, any negative openQty on this invoice line is
                            ' set back to 0. This lets the invoice header total below reach 0.
                            sqlStr = "Update apinvoicel set " &
                                     "   openQty = 0 " &
                                     " where itemcd=@itemCode" &
                                     "   and transNo =@basedTransNo" &
                                     "   and id = @basedLineID " &
                                     "   and openqty < 0 "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = CommandType.Text
                            sqlComm.ExecuteNonQuery()
                            sqlComm.Parameters.Clear()
                            ' The same closing rule as for the purchase-order header is applied to
                            ' apinvoiceh. Here it is marked with the A/P Reserve Invoice module
                            ' name.
                            sqlStr = "Update apinvoiceh set " &
                                     "   `status` = (Case ifnull((Select sum(openQty) " &
                                     "                           From apinvoicel  " &
                                     "                           Where TransNo = '" & Replace(Trim(dtrow("basedTransNo")), "'", "''") & "'),0) " &
                                     "                   When 0 then 'Closed' " &
                                     "                   Else 'Open'" &
                                     "              End), " &
                                     "   dtClosed = now(), " &
                                     "   closedByuser = '" & Session("usercd") & "', " &
                                     "   closedFromModule = 'A/P Reserve Invoice' " &
                                     " where transNo ='" & Replace(Trim(dtrow("basedTransNo")), "'", "''") & "' " &
                                     "   and `status` <> 'Closed' "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = CommandType.Text
                            sqlComm.ExecuteNonQuery()
                            '==========================================================based on APRESERVE============================================================
                        End If
                        ' One movement row per line, with an empty serialNo. Example: onHand 10
                        ' before, qty 3 times itemsperunit 12 gives beginQty 10, InQty 36 and
                        ' endQty 46. For Service lines all three are 0.
                        sqlStr = "Insert Into InventoryMovement (" &
                                    "    itemcode," &
                                    "    itemname," &
                                    "    fromModule," &
                                    "    transno," &
                                    "    lineID," &
                                    "    InQty," &
                                    "    OutQty," &
                                    "    unitPrice," &
                                    "    CurrencyCode," &
                                    "    serialNo," &
                                    "    warehouseCode," &
                                    "    dtAdded," &
                                    "    addedByUser," &
                                    "    beginQty," &
                                    "    endQty" &
                                    "    ) Values (" &
                                    "    '" & Replace(Trim(dtrow("itemcd")), "'", "''") & "'," &
                                    "    '" & Replace(Trim(dtrow("itemname")), "'", "''") & "'," &
                                    "    'GRPO'," &
                                    "    '" & Replace(Trim(transNo), "'", "''") & "'," &
                                    "    '" & dtrow("grpolID") & "', " &
                                    "   '" & CDbl(dtrow("qty")) * oEASy & "', " &
                                    "   '0', " &
                                    "   '" & CDbl(dtrow("unitprice")) & "', " &
                                    "   '" & Replace(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)), "'", "''") & "', " &
                                    "   '', " &
                                    "   '" & Replace(Trim(dtrow("wrhse")), "'", "''") & "', " &
                                    "   now(), " &
                                    "   '" & Session("usercd") & "', " &
                                    "   '" & oPQty & "', " &
                                    "   '" & oPQty + CDbl(dtrow("qty")) * oEASy & "' " &
                                    "  )     "
                        ' A movement row is written for every line, Service or not, after the
                        ' stock and source updates. lineID ties the row to its grpol line, and the
                        ' currency falls back to PHP when the selection is empty.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = CommandType.Text
                        sqlComm.ExecuteNonQuery()
                        ' ManageItemBy is compared in upper case. Any value other than NONE,
                        ' including an empty string stored on the item, triggers serial or batch
                        ' handling.
                        If UCase(dtrow("ManageItemBy")) <> "NONE" Then
                            Dim ds2 As New DataSet
                            Dim dt3 As New DataTable
                            ' Finds the serial or batch rows for this line by item, LID equal to
                            ' grpolID, and the posted number. This is why serialtrans was
                            ' renumbered above.
                            sqlStr = "Select serialNo, " &
                                         "       itemcode, " &
                                         "       transID, " &
                                         "       expirationDate, " &
                                         "       qty, " &
                                         "       ifnull((select wrhse from grpol where grpolID=S.lid),'') as wrhse " &
                                         "From SerialTrans S  where itemcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "' " &
                                         "       and LID = '" & dtrow("grpolID") & "' " &
                                         "       and transNo ='" & Replace(Trim(transNo), "'", "''") & "'"
                            ' The OSRI lookup and update below key on the receipt line's
                            ' warehouse, dtrow("wrhse"), together with the item and the serial
                            ' number.
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandTimeout = 360
                            sqlDa = New MySqlDataAdapter(sqlComm)
                            sqlDa.Fill(ds2)
                            dt3 = ds2.Tables(0)
                            ' Each serial or batch row for the line is added to OSRI and then
                            ' recorded as a serial movement, one pair of statements per row. A
                            ' managed item with no serial rows for this line gets no serial
                            ' movement at all.
                            For Each dtr3 In dt3.Rows
                                Dim ds4 As New DataSet
                                Dim dt4 As New DataTable
                                ' oQty is reset for each serial row, so a serial that is new to
                                ' OSRI begins its movement at 0.
                                Dim oQty As Double = 0
                                ' OSRI is matched by item, serial number and warehouse only. The
                                ' branch is not part of the match, although brcode is stored when
                                ' a row is inserted.
                                sqlStr = "Select serialNo, ifnull(remQty,0) as remQty  From OSRI   where itemcode='" & Replace(Trim(dtrow("itemcd")), "'", "''") & "'    and serialNo='" & Replace(Trim(dtr3("serialNo")), "'", "''") & "'    and warehouseCode ='" & Replace(Trim(dtrow("wrhse")), "'", "''") & "' "
                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandTimeout = 360
                                sqlDa = New MySqlDataAdapter(sqlComm)
                                sqlDa.Fill(ds4)
                                dt4 = ds4.Tables(0)
                                ' A serial or batch not yet in OSRI for this warehouse is inserted
                                ' with qty and remqty both equal to the received quantity. A value
                                ' that is not a date stores a null expiration.
                                If dt4.Rows.Count = 0 Then
                                    Dim exps As Nullable(Of Date)
                                    If IsDate(dtr3("expirationDate")) = True Then
                                        ' A parseable value is converted to a Date and later
                                        ' written as yyyy-MM-dd. Anything else, including a
                                        ' database null, leaves exps empty and produces an
                                        ' unquoted null in the insert.
                                        exps = CDate(dtr3("expirationDate"))
                                    Else
                                        exps = Nothing
                                    End If
                                    ' The new OSRI row stores the serial row's transID as
                                    ' sysserial, status '0', isLayAway '0' and the session branch.
                                    ' qty and remqty take the serial row's qty as stored, not
                                    ' scaled by itemsperunit.
                                    sqlStr = "Insert Into osri (" &
                                                "    itemCode," &
                                                "    sysserial," &
                                                "    serialno," &
                                                "    `status`," &
                                                "    brcode," &
                                                "    dtAdded," &
                                                "    isLayAway," &
                                                "    qty," &
                                                "    remqty," &
                                                "    warehousecode," &
                                                "    expirationDate" &
                                                "    ) Values (" &
                                                "        '" & Replace(Trim(dtr3("itemcode")), "'", "''") & "'," &
                                                "        '" & Replace(Trim(dtr3("transID")), "'", "''") & "'," &
                                                "        '" & Replace(Trim(dtr3("serialNo")), "'", "''") & "'," &
                                                "        '0'," &
                                                "        '" & Session("brcode") & "', " &
                                                "       now(), " &
                                                "       '0', " &
                                                "       '" & CDbl(dtr3("qty")) & "', " &
                                                "       '" & CDbl(dtr3("qty")) & "', " &
                                                "       '" & Replace(Trim(dtrow("wrhse")), "'", "''") & "', " &
                                                "      " & IIf(IsNothing(exps), "null", "'" & Format(exps, "yyyy-MM-dd") & "'") & " " &
                                                "  )     "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = CommandType.Text
                                    sqlComm.ExecuteNonQuery()
                                Else
                                    ' Column 1 is remQty before this receipt; it becomes beginQty
                                    ' of the serial movement.
                                    oQty = dt4.Rows(0)(1)
                                    ' The status expression is assigned before qty and remQty, so
                                    ' it sees remQty before this receipt is added. The row gets
                                    ' status '1' only when the old remQty plus the received
                                    ' quantity is 0, otherwise '0'.
                                    sqlStr = "Update OSRI set " &
                                                "   `status`= (case (`remQty` + " & CDbl(dtr3("qty")) & ") when 0 then '1' else '0'  end)," &
                                                "    `qty`= (`qty` + " & CDbl(dtr3("qty")) & ")," &
                                                "    `remQty`= (`remQty` + " & CDbl(dtr3("qty")) & ") " &
                                                " where itemcode='" & Replace(Trim(dtr3("itemcode")), "'", "''") & "'    and serialNo='" & Replace(Trim(dtr3("serialNo")), "'", "''") & "'    and warehouseCode ='" & Replace(Trim(dtrow("wrhse")), "'", "''") & "' "
                                    ' Worked example of the status rule: remQty -3 before and qty
                                    ' 3 received gives status '1', qty raised by 3 and remQty 0.
                                    ' With remQty 2 before, the status is '0' and remQty becomes
                                    ' 5.
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = CommandType.Text
                                    sqlComm.ExecuteNonQuery()
                                End If
                                ' InQty here is the serial row's qty as stored, without
                                ' itemsperunit; endQty is the earlier remQty plus that qty. A new
                                ' serial begins at 0.
                                sqlStr = "Insert Into serialbatchinventorymovement (" &
                                            "    itemcode," &
                                            "    itemname," &
                                            "    fromModule," &
                                            "    transno," &
                                            "    lineID," &
                                            "    InQty," &
                                            "    OutQty," &
                                            "    unitPrice," &
                                            "    CurrencyCode," &
                                            "    serialNo," &
                                            "    warehouseCode," &
                                            "    dtAdded," &
                                            "    addedByUser," &
                                            "    beginQty," &
                                            "    endQty" &
                                            "    ) Values (" &
                                            "    '" & Replace(Trim(dtrow("itemcd")), "'", "''") & "'," &
                                            "    '" & Replace(Trim(dtrow("itemname")), "'", "''") & "'," &
                                            "    'GRPO'," &
                                            "    '" & Replace(Trim(transNo), "'", "''") & "'," &
                                            "    '" & dtrow("grpolID") & "', " &
                                            "   '" & CDbl(dtr3("qty")) & "', " &
                                            "   '0', " &
                                            "   '" & CDbl(dtrow("unitprice")) & "', " &
                                            "   '" & Replace(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)), "'", "''") & "', " &
                                            "   '" & Replace(Trim(dtr3("serialNo")), "'", "''") & "', " &
                                            "   '" & Replace(Trim(dtrow("wrhse")), "'", "''") & "', " &
                                            "   now(), " &
                                            "   '" & Session("usercd") & "', " &
                                            "   '" & oQty & "', " &
                                            "   '" & oQty + CDbl(dtr3("qty")) & "' " &
                                            "  )     "
                                ' For example, a serial with remQty 2 before this receipt and qty
                                ' 3 on the serial row gets a movement with beginQty 2, InQty 3 and
                                ' endQty 5.
                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandType = CommandType.Text
                                sqlComm.ExecuteNonQuery()
                            Next
                        End If
                    Next
                    ' Commit happens only after every line is processed, so header, lines, stock,
                    ' source documents and movements are saved together or not at all.
                    mySqlTrans.Commit()
                    ' Disposal and closing come after the commit. From here on the transaction is
                    ' finished, and the remaining steps only update the page.
                    sqlDa.Dispose()
                    sqlComm.Dispose()
                    mySqlConn.Close()
                    ' Stores the posted number under the same session key the draft number was
                    ' read from.
                    Session("grpotransNo") = transNo
                    ' After the commit the form is switched to read-only, and the number and date
                    ' boxes are disabled as well.
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    ' lblStatus is set to Posted before the refresh calls that follow.
                    lblStatus.Text = "Posted"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    ' The print button is enabled only if lblStatus reads Draft, Closed or Open at
                    ' this point. If it still reads Posted, as set above, printing stays disabled.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If
                    ' TryCast returns Nothing when the control is missing or is not a Button. The
                    ' add-new button is therefore shown only when it is found as a Button.
                    Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
                    If Not IsNothing(btn) Then
                        btn.Visible = True
                    End If
                    PopulateItems()
                    ' The apply and edit buttons and the line list are disabled once the document
                    ' is posted.
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                    EnableDisableGvList(False)
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                Catch ex As Exception
                    ' Any failure undoes every write of this posting. transNo still holds the
                    ' generated number even though nothing under it was saved.
                    mySqlTrans.Rollback()
                    sqlDa.Dispose()
                    sqlComm.Dispose()
                    mySqlConn.Close()
                    ' Apostrophes are removed from the exception text before it goes to the popup,
                    ' which is titled as not saved.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        Loop
        Catch
            ' The state check matters because the inner path closes the connection itself.
            ' Rollback is attempted only while the connection is still open.
            If mySqlConn.State = ConnectionState.Open Then
                mySqlTrans.Rollback()
                mySqlConn.Close()
            End If
            ' Throw without an argument passes the original exception on to the caller. Because
            ' transNo is ByRef, it may already hold a number generated before the failure.
            Throw
        End Try
    End Sub
#End Region

End Class
