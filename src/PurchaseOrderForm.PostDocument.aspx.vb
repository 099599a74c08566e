' Posts a purchase order inside one serializable MySQL transaction. It first settles a
' branch-scoped number of the form PO-<brcode>-NNNNNN. Then it takes one of three paths: it
' re-dates an already open order, promotes a draft header and its lines, or inserts a new header
' and claims the user's unassigned lines. For non-service documents it then adds each line's
' quantity to on-order stock and draws down any linked purchase quotation. The same connection,
' command and transaction are used for every statement, and nothing is committed until all writes
' succeed. After commit the form is switched to a read-only Open state and reloaded.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports System.Net.WebRequestMethods
Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' transNo is ByRef, so the caller receives the number that was actually used. That can be a
    ''' freshly generated number, the Session("duplicate") value, or the incoming value for an Open
    ''' order.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)
        Dim base As New BasePage
        Dim sqlInsert, sqlupdate As String
        Dim itemgrid As DataTable = New DataTable
        Dim isinsert As Boolean = True
        Dim sqlConnection As New MySqlConnection
        Dim sqlComm As New MySqlCommand
        Dim sqlTran As MySqlTransaction
        Dim sqlDataAdapter As New MySqlDataAdapter
        Dim sqlDs As DataSet = New DataSet
        Dim maxNo As Long = 0
        ' The connection comes from BasePage.GetConnection for the session's database. It must be
        ' opened before BeginTransaction can be called on it.
        sqlConnection = base.GetConnection(Session("dbName"))
        sqlConnection.Open()
        ' Every later statement runs through sqlComm, which is bound to this transaction. The
        ' numbering reads, header and line writes, and stock updates therefore commit or roll back
        ' as one unit.
        sqlTran = sqlConnection.BeginTransaction(IsolationLevel.Serializable)
        With sqlComm
            .Connection = sqlConnection
            .Transaction = sqlTran
        End With
        ' Only Draft and New documents get a new number here. For other statuses transNo keeps the
        ' value passed in by the caller.
        If Trim(lblStatus.Text) = "Draft" Or Trim(lblStatus.Text) = "New" Then
            Dim DocNo As DataSet = New DataSet
            Dim dttable As DataTable = New DataTable
            ' The next number is the branch maximum of the last six characters of transNo, cast to
            ' unsigned, plus one. ifnull yields 0 when the branch has no orders yet. Example: if
            ' the highest number in branch B1 is PO-B1-000041, maxNo is 41 and the new number is
            ' PO-B1-000042.
            sqlInsert = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                        "FROM purchaseorderh where brcode='" & MySqlHelper.EscapeString(Session("brcode")) & "'"
            With sqlComm
                .CommandText = sqlInsert
                .CommandTimeout = 360
            End With
            sqlDataAdapter = New MySqlDataAdapter(sqlComm)
            sqlDataAdapter.Fill(DocNo)
            dttable = DocNo.Tables(0)

            ' The MAX aggregate returns a single row, so only the first row is read before leaving
            ' the loop.
            For Each row As Object In dttable.Rows
                maxNo = row.Item("MaxTrans")
                Exit For
            Next
            ' PadLeft keeps the numeric part six digits wide, e.g. 7 becomes 000007. That matches
            ' the right(transNo,6) extraction used by the query above.
            transNo = "PO-" & Session("brcode") & "-" & (maxNo + 1).ToString.PadLeft(6, "0")
        End If
        ' This loop repeats until transNo matches no existing header row. Each time a match is
        ' found, the number is recomputed from the current branch maximum.
        While isinsert
            Dim dtser As DataSet = New DataSet
            sqlInsert = Nothing
            sqlInsert = "Select * From purchaseorderh where transNo = '" & MySqlHelper.EscapeString(Trim(transNo)) & "'"
            With sqlComm
                .CommandText = sqlInsert
                .CommandTimeout = 360
            End With
            sqlDataAdapter = New MySqlDataAdapter(sqlComm)
            sqlDataAdapter.Fill(dtser)
            itemgrid = dtser.Tables(0)
            ' A row with this number already exists, so the loop goes round again with a
            ' recomputed number. When no row exists, isinsert turns False and the loop ends.
            If itemgrid.Rows.Count > 0 Then

                isinsert = True
                Dim DocNo As DataSet = New DataSet
                Dim dttable As DataTable = New DataTable
                sqlInsert = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                            "FROM purchaseorderh where brcode='" & MySqlHelper.EscapeString(Session("brcode")) & "'"
                With sqlComm
                    .CommandText = sqlInsert
                    .CommandTimeout = 360
                End With
                sqlDataAdapter = New MySqlDataAdapter(sqlComm)
                sqlDataAdapter.Fill(DocNo)
                dttable = DocNo.Tables(0)

                For Each row As Object In dttable.Rows
                    maxNo = row.Item("MaxTrans")
                    Exit For
                Next

                transNo = "PO-" & Session("brcode") & "-" & (maxNo + 1).ToString.PadLeft(6, "0")
            Else
                isinsert = False
            End If
        End While

        ' A non-empty Session("duplicate") replaces both the number and the text box value.
        ' Because this happens after the uniqueness loop, that value is not checked against
        ' existing headers.
        If Session("duplicate") <> "" Then
            Me.txtTransNo.Text = Session("duplicate")
            transNo = Session("duplicate")
        End If

        Try
            ' A non-numeric exchange rate is replaced by 1 so the later CDbl conversion in the
            ' insert or update succeeds.
            If Not (IsNumeric(txtExchangeRate.Text)) Then
                Me.txtExchangeRate.Text = "1"
            End If

            ' And binds tighter than Or here. The test therefore reads as (session Draft with a
            ' non-blank number) or label Open. Either case updates an existing header; every other
            ' case falls to the insert branch below.
            If Session("stat") = "Draft" And Trim(txtTransNo.Text) <> "" Or lblStatus.Text = "Open" Then
                Dim strUDF As String = ""
                Dim dtUDFlist As DataTable
                dtUDFlist = New DataTable
                ' Each custom-field row supplies aliasID, dataType, validationType and descr. The
                ' column name is U_<aliasID>, and the input control is found in pnlUDF as
                ' txtU_<aliasID> for a text box or cboU_<aliasID> for a dropdown.
                dtUDFlist = CustomFields(g_TableName)

                For Each rowUDF As Object In dtUDFlist.Rows
                    ' For dataType A, the value is escaped and quoted as text. ValidationType N
                    ' reads a text box and V reads a dropdown's selected value.
                    If rowUDF("dataType") = "A" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                ' Both branches append the same fragment. Every fragment ends in a
                                ' comma so the whole list can sit directly before the transNo
                                ' assignment in the SET clause.
                                If Trim(strUDF) = "" Then
                                    strUDF = "U_" & rowUDF("aliasID") & " = '" & Trim((MySqlHelper.EscapeString(txtUDF.Text))) & "',"
                                Else
                                    strUDF = strUDF & "U_" & rowUDF("aliasID") & " = '" & Trim((MySqlHelper.EscapeString(txtUDF.Text))) & "',"
                                End If
                            Case "V"
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                If Trim(strUDF) = "" Then
                                    strUDF = "U_" & rowUDF("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(cboUDF.SelectedValue)) & "',"
                                Else
                                    strUDF = strUDF & "U_" & rowUDF("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(cboUDF.SelectedValue)) & "',"
                                End If
                        End Select
                    ElseIf rowUDF("dataType") = "N" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                ' Numeric fields are normalised through CDbl but are still written
                                ' as quoted literals.
                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & rowUDF("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        strUDF = strUDF & "U_" & rowUDF("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ' A non-numeric entry only raises a popup. This field is left
                                    ' out of strUDF and the save carries on.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & rowUDF("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        strUDF = strUDF & "U_" & rowUDF("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next

                ' An already open order only has its three dates changed, located by the number
                ' shown in the text box. Custom fields, totals and lines are left as they are.
                If lblStatus.Text = "Open" Then
                    sqlupdate = "Update purchaseorderh " & _
                                   "Set " & _
                                   "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                   "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                   "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "'  " & _
                                   "where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
                    With sqlComm
                        .CommandText = sqlupdate
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With
                Else
                    ' For a draft, the header row is found by draftNo equal to the text box value.
                    ' It receives the new transNo, the branch, status Open and all form values,
                    ' with the custom-field assignments leading the SET list. CDate and CDbl throw
                    ' on unparseable text, which sends control to the Catch and rolls back.
                    sqlupdate = "Update purchaseorderh " & _
                                "Set " & strUDF & _
                                "   transNo = '" & MySqlHelper.EscapeString(transNo) & "', " & _
                                "   brcode = '" & MySqlHelper.EscapeString(Session("brcode")) & "', " & _
                                "   status = 'Open', " & _
                                "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                "   vendorcode = '" & MySqlHelper.EscapeString(Trim(txtVendorCode.Text)) & "', " & _
                                "   doctype = '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                                "   vendorRefNo = '" & MySqlHelper.EscapeString(Trim(txtVendorRefNo.Text)) & "', " & _
                                "   remarks = '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                                "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                "   freight = '" & CDbl(txtFreight.Text) & "', " & _
                                "   tax = '" & CDbl(txtTax.Text) & "', " & _
                                "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                "   buyer = '" & MySqlHelper.EscapeString(txtBuyer.Text) & "', " & _
                                "   paymentTerms = '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " & _
                                "   currencyCode = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "   dtLastModified  = now(), " & _
                                "   lastModifiedByUser = '" & MySqlHelper.EscapeString(Session("usercd")) & "' " & _
                                " where draftNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
                    With sqlComm
                        .CommandText = sqlupdate
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With
                End If

                ' Open orders leave their lines untouched on this path.
                If lblStatus.Text = "Open" Then

                Else

                    ' Draft lines are stored under the draft number and the current user. They are
                    ' moved to the new transNo, their open quantity is reset to the full quantity,
                    ' and they are marked POSTED.
                    sqlupdate = "Update purchaseorderl set " & _
                                "   transNo = '" & MySqlHelper.EscapeString(transNo) & "', " & _
                                "   openqty=qty, " & _
                                "   lnstatus='POSTED' " & _
                                "where transno='" & MySqlHelper.EscapeString(Trim(Me.txtTransNo.Text)) & "' " & _
                                "       and usercd='" & MySqlHelper.EscapeString(Session("usercd")) & "'"
                    With sqlComm
                        .CommandText = sqlupdate
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With
                End If
            Else
                ' New document: the column list and value list are built in the same loop over the
                ' custom fields. Both end in a comma so they can be placed directly before transno
                ' and its value.
                Dim columnIDs As String = ""
                Dim columnValues As String = ""
                Dim dtUDFlist As DataTable
                dtUDFlist = New DataTable
                dtUDFlist = CustomFields(g_TableName)

                ' One column name is added for every custom-field row, whatever its type. The
                ' value for that column is added in the type-specific branches that follow.
                For Each rowUDF As Object In dtUDFlist.Rows
                    If Trim(columnIDs) = "" Then
                        columnIDs = "U_" & rowUDF("aliasID") & ","
                    Else
                        columnIDs = columnIDs & "U_" & rowUDF("aliasID") & ","
                    End If

                    If rowUDF("dataType") = "A" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                If Trim(columnValues) = "" Then
                                    columnValues = "'" & Trim((MySqlHelper.EscapeString(txtUDF.Text))) & "',"
                                Else
                                    columnValues = columnValues & "'" & Trim((MySqlHelper.EscapeString(txtUDF.Text))) & "',"
                                End If
                            Case "V"
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                If Trim(columnValues) = "" Then
                                    columnValues = "'" & Trim(MySqlHelper.EscapeString(cboUDF.SelectedValue)) & "',"
                                Else
                                    columnValues = columnValues & "'" & Trim(MySqlHelper.EscapeString(cboUDF.SelectedValue)) & "',"
                                End If
                        End Select
                    ElseIf rowUDF("dataType") = "N" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(columnValues) = "" Then
                                        columnValues = "'" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        columnValues = columnValues & "'" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(columnValues) = "" Then
                                        columnValues = "'" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        columnValues = columnValues & "'" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next
                ' The new header is inserted already in status Open, with dtAdded set by the
                ' database clock and addedByuser taken from the session.
                sqlInsert = "Insert Into purchaseorderh (" & _
                                columnIDs & _
                                " transno, " & _
                                " brcode, " & _
                                " status, " & _
                                " transDate, " & _
                                " deliveryDate, " & _
                                " documentDate, " & _
                                " vendorcode, " & _
                                " doctype, " & _
                                " vendorRefNo, " & _
                                " remarks, " & _
                                " totalBeforeDiscount, " & _
                                " discount, " & _
                                " freight, " & _
                                " tax, " & _
                                " totalPaymentDue, " & _
                                " buyer, " & _
                                " PurchaseRequisition, " & _
                                " PurchaseOrderReference, " & _
                                " paymentTerms, " & _
                                " currencyCode, " & _
                                " exchangerate, " & _
                                " dtAdded, " & _
                                " addedByuser " & _
                                " ) " & _
                                "Values ( " & columnValues & _
                                " '" & MySqlHelper.EscapeString(Trim(transNo)) & "', " & _
                                " '" & MySqlHelper.EscapeString(Session("brcode")) & "', " & _
                                " 'Open', " & _
                                " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtVendorCode.Text)) & "', " & _
                                " '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtVendorRefNo.Text)) & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                                " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                " '" & CDbl(txtDiscount.Text) & "', " & _
                                " '" & CDbl(txtFreight.Text) & "', " & _
                                " '" & CDbl(txtTax.Text) & "', " & _
                                " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                " '" & MySqlHelper.EscapeString(txtBuyer.Text) & "', " & _
                                " '" & MySqlHelper.EscapeString(txtPurchaseRequisition.Text) & "', " & _
                                " '" & MySqlHelper.EscapeString(txtPurchaseOrderReference.Text) & "', " & _
                                " '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " & _
                                " '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                " '" & CDbl(txtExchangeRate.Text) & "', " & _
                                " now(), " & _
                                " '" & MySqlHelper.EscapeString(Session("usercd")) & "' " & _
                                " ) "

                With sqlComm
                    .CommandText = sqlInsert
                    .CommandType = CommandType.Text
                    .ExecuteNonQuery()
                End With

                ' Lines for a new order wait with a blank transno and blank lnstatus, scoped to
                ' this branch and user. This update claims all of them for the order just
                ' inserted.
                sqlInsert = "Update purchaseorderl set " & _
                            "   transno='" & MySqlHelper.EscapeString(Trim(transNo)) & "', " & _
                            "   openqty=qty, " & _
                            "   lnstatus='POSTED' " & _
                            "where transno='' " & _
                            "       and lnstatus='' " & _
                            "       and brcode='" & MySqlHelper.EscapeString(Session("brcode")) & "'" & _
                            "       and usercd='" & MySqlHelper.EscapeString(Session("usercd")) & "'"
                With sqlComm
                    .CommandText = sqlInsert
                    .CommandType = CommandType.Text
                    .ExecuteNonQuery()
                End With
            End If

            ' An order that was already Open skips the stock effects. Its lines were counted when
            ' it was first posted.
            If lblStatus.Text = "Open" Then

            Else
                txtTransNo.Text = transNo

                ' Service documents carry no stock, so on-order quantities and quotation links are
                ' only processed for other document types.
                If cboDocType.SelectedValue <> "Service" Then

                    Dim dtl As DataTable = New DataTable
                    Dim dtbhand As DataTable = New DataTable
                    ' This reads the lines now filed under transNo, which covers both the
                    ' promoted-draft and the new-order paths. The ifnull defaults keep the later
                    ' CDbl and string comparisons from meeting nulls, and itemsperunit defaults to
                    ' 1.
                    sqlInsert = " Select qty, wrhse, " & _
                        "        serNo, " & _
                        "        ifnull(unitprice,0) as unitprice, " & _
                        "        ifnull(basedFrom,'') as basedFrom, " & _
                        "        ifnull(basedTransNo,'') as basedTransNo, " & _
                        "        ifnull(wrhse,'') as wrhse, " & _
                        "        ifnull(itemsperunit,'1') as itemsperunit, " & _
                        "        itemcd " & _
                        " From purchaseorderl  " & _
                        " where transno='" & MySqlHelper.EscapeString(Trim(transNo)) & "' "
                    With sqlComm
                        .CommandText = sqlInsert
                        .CommandTimeout = 360
                    End With
                    sqlDataAdapter = New MySqlDataAdapter(sqlComm)
                    sqlDataAdapter.Fill(sqlDs)
                    dtl = sqlDs.Tables(0)

                    For Each row As Object In dtl.Rows
                        ' Quantities are converted to base units before stock is touched. Example:
                        ' qty 5 with itemsperunit 12 adds 60 to onOrder.
                        Dim itemsperunit As Double = CDbl(row.Item("itemsperunit"))
                        Dim dsonhand As DataSet = New DataSet
                        ' This checks whether a stock row exists for this item, branch and
                        ' warehouse, which decides between inserting and incrementing below.
                        sqlInsert = " Select itemcode " & _
                            " From itemBranch  " & _
                            " where itemcode='" & MySqlHelper.EscapeString(Trim(row.Item("itemcd"))) & "' " & _
                            "   and brcode ='" & MySqlHelper.EscapeString(Trim(Session("brcode"))) & "' " & _
                            "   and warehouse ='" & MySqlHelper.EscapeString(Trim(row.Item("wrhse"))) & "' "
                        With sqlComm
                            .CommandText = sqlInsert
                            .CommandTimeout = 360
                        End With
                        sqlDataAdapter = New MySqlDataAdapter(sqlComm)
                        sqlDataAdapter.Fill(dsonhand)
                        dtbhand = dsonhand.Tables(0)
                        ' When no stock row exists, one is created with zero on hand and zero
                        ' committed, the converted quantity on order, and stat 1.
                        If (dtbhand.Rows.Count = 0) Then
                            sqlInsert = "Insert into itemBranch ( " & _
                                        " itemcode, " & _
                                        " brcode, " & _
                                        " warehouse, " & _
                                        " onHand, " & _
                                        " isComitted, " & _
                                        " onOrder, " & _
                                        " stat " & _
                                        " ) " & _
                                        "Values ( " & _
                                        " '" & MySqlHelper.EscapeString(Trim(row.Item("itemcd"))) & "', " & _
                                        " '" & MySqlHelper.EscapeString(Session("brcode")) & "', " & _
                                        " '" & MySqlHelper.EscapeString(Trim(row.Item("wrhse"))) & "', " & _
                                        " '0', " & _
                                        " '0', " & _
                                        " '" & CDbl(row.Item("qty")) * itemsperunit & "', " & _
                                        " '1' " & _
                                        " ) "
                            With sqlComm
                                .CommandText = sqlInsert
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With
                        Else
                            ' When the stock row exists, the converted quantity is added to
                            ' onOrder in place rather than overwritten.
                            sqlInsert = "Update itemBranch set " & _
                                        "   onOrder = (onOrder + " & CDbl(row.Item("qty")) * itemsperunit & ") " & _
                                        " where itemcode='" & MySqlHelper.EscapeString(Trim(row.Item("itemcd"))) & "' " & _
                                        "   and brcode ='" & MySqlHelper.EscapeString(Trim(Session("brcode"))) & "' " & _
                                        "   and warehouse ='" & MySqlHelper.EscapeString(Trim(row.Item("wrhse"))) & "' "
                            With sqlComm
                                .CommandText = sqlInsert
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With
                        End If

                        ' The item master's onOrder rises by the same base-unit amount as the
                        ' branch row. lastPurchasedPrice takes this line's unit price, so with
                        ' several lines for one item the last line processed wins.
                        sqlInsert = "Update item set " & _
                                    "   onOrder = (onOrder + " & CDbl(row.Item("qty")) * itemsperunit & "), " & _
                                    "   lastPurchasedPrice = '" & CDbl(row.Item("unitprice")) & "' " & _
                                    " where itmcode='" & MySqlHelper.EscapeString(Trim(row.Item("itemcd"))) & "' "
                        With sqlComm
                            .CommandText = sqlInsert
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With

                        ' Lines copied from a purchase quotation reduce that quotation line's open
                        ' quantity. The reduction uses the raw line qty, not the
                        ' itemsperunit-converted amount.
                        If row.Item("basedFrom") = "PQ" Then

                            sqlInsert = "Update purchaseQuotationl set " & _
                                        "   openQty = (openQty - " & CDbl((row.Item("qty"))) & ") " & _
                                        " where itemcd='" & MySqlHelper.EscapeString(Trim(row.Item("itemcd"))) & "' " & _
                                        "   and transNo ='" & MySqlHelper.EscapeString(Trim(row.Item("basedTransNo"))) & "'"
                            With sqlComm
                                .CommandText = sqlInsert
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                            ' This clamps over-drawn quotation lines to zero. Example: openQty 3
                            ' minus PO qty 5 gives -2, which this statement resets to 0.
                            sqlInsert = "Update purchaseQuotationl set " & _
                                        "   openQty = 0 " & _
                                        " where itemcd='" & MySqlHelper.EscapeString(Trim(row.Item("itemcd"))) & "' " & _
                                        "   and transNo ='" & MySqlHelper.EscapeString(Trim(row.Item("basedTransNo"))) & "'" & _
                                        "   and openQty < 0 "
                            With sqlComm
                                .CommandText = sqlInsert
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                            ' The quotation header becomes Closed when its lines' open quantities
                            ' sum to 0, with no lines also counting as 0, and stays Open
                            ' otherwise. dtClosed and closedByuser are stamped in both cases.
                            ' Headers already Closed are skipped, and because this runs once per
                            ' line the status is re-evaluated after every line.
                            sqlInsert = "Update purchaseQuotationh set " & _
                                        "   `status` = (Case ifnull((Select sum(openQty) " & _
                                        "                           From purchaseQuotationl  " & _
                                        "                            Where TransNo = '" & MySqlHelper.EscapeString(Trim(row.Item("basedTransNo"))) & "'),0)" & _
                                        "                    When 0 then 'Closed' " & _
                                        "                   Else 'Open'" & _
                                        "               End), " & _
                                        "   dtClosed = now(), " & _
                                        "   closedByuser = '" & MySqlHelper.EscapeString(Session("usercd")) & "', " & _
                                        "   closedFromModule = 'Purchase Order' " & _
                                        " where transNo ='" & MySqlHelper.EscapeString(Trim(row.Item("basedTransNo"))) & "' " & _
                                        "   and `status` <> 'Closed' "


                            With sqlComm
                                .CommandText = sqlInsert
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With
                        End If
                    Next
                End If
            End If
            ' The commit happens only after every header, line and stock write has succeeded. The
            ' command and connection are released afterwards.
            sqlTran.Commit()
            sqlDataAdapter.Dispose()
            sqlComm.Dispose()
            sqlConnection.Close()
            ' From here on the form reflects the committed order. Fields are locked, the status
            ' becomes Open in both the label and the session, and the number shown is the one
            ' actually used.
            txtTransNo.Text = transNo
            EnableFields(False)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            lblStatus.Text = "Open"
            Session("stat") = "Open"
            ' The status was set to Open just above, so this test is true and printing is enabled.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            ' Session state, displayed data and the print layout are reloaded from the database
            ' after the commit.
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = True
            btnBack.Visible = True

            ' btnAddNew may not exist in ActionPanel, so it is looked up with TryCast and only
            ' shown when it is found.
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If
            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            ' The line grid is repopulated and disabled, and edit mode is cleared so later
            ' postbacks treat the order as read-only.
            PopulateItems(Nothing)
            EnableDisableGvList(False)
            Session("EditMode") = "False"
            ShowPopupMessage("Record Successfully Saved!", "Saved!")

        Catch ex As Exception
            ' Any exception raised inside the Try undoes every write in the transaction, including
            ' CDate or CDbl failures on form input. The numbering queries above the Try are
            ' outside this handler.
            sqlTran.Rollback()
            sqlDataAdapter.Dispose()
            sqlComm.Dispose()
            sqlConnection.Close()
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        End Try
        ' The duplicate number is cleared whether the save succeeded or failed, so it is not
        ' applied to the next posting.
        Session("duplicate") = ""
    End Sub
End Class
