' Builds the invoice line grid's user-defined field editors and copies open goods-receipt lines
' into this invoice. gvlist_RowCreated adds a text box or drop-down to each data row of gvList for
' every custom field of g_TableNameLine. OnRowDataBoundLine fills a nested grid of each receipt's
' lines. btnChoose_Click turns the client-side selection in hdnSelected into SaveMultipleGRPO
' calls, one per selected receipt line. Each call inserts rows into apinvoicel and refills the
' header fields from the receipt header, then the page saves session state and reloads itself.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page



#Region "UDF"
    ''' <summary>
    ''' RowCreated runs both when rows are data-bound and when they are rebuilt from view state on
    ''' postback, so the dynamic controls exist on every request and their posted values can be read
    ''' back.
    ''' </summary>
    Protected Sub gvlist_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strUDFCoded As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The custom-field list is queried again for every data row, so a grid of n rows runs
            ' n lookups.
            dt = CustomFields(g_TableNameLine)
            For Each dr In dt.Rows
                ' Fields with validation type "N" get a free-entry text box and "V" fields get a
                ' drop-down list; fields with any other type get no control.
                If dr("validationType") = "N" Then
                    Dim count As Integer = 0
                    Dim txtUDF As New TextBox
                    ' The ID only has to be unique within the row, because each GridViewRow is its
                    ' own naming container.
                    txtUDF.ID = "txtU_" & dr("aliasID")
                    ' Datatype "N" and "D" fields set the HTML input type so the browser shows a
                    ' number, date or time editor; "D" falls back to date when the structure type
                    ' is neither "D" nor "T".
                    Select Case dr("datatype")
                        Case "A"
                            txtUDF.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtUDF.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtUDF.Attributes.Add("type", "number")
                        Case "D"
                            Select Case dr("structuretype")
                                Case "D"
                                    txtUDF.Attributes.Add("type", "date")
                                Case "T"
                                    txtUDF.Attributes.Add("type", "time")
                                Case Else
                                    txtUDF.Attributes.Add("type", "date")
                            End Select
                    End Select
                    ' The control is placed by finding the column whose header text equals the
                    ' field description. count is the index into the data row's cells, so it
                    ' assumes header and data rows have the same cell layout. If no header
                    ' matches, the control is created but never added.
                    For Each dc As DataControlFieldCell In gvList.HeaderRow.Cells
                        If dc.Text = dr("descr") Then
                            e.Row.Cells(count).Controls.Add(txtUDF)
                        End If
                        count += 1
                    Next
                ElseIf dr("validationType") = "V" Then

                    Dim count As Integer = 0

                    Dim cboUDF As New DropDownList
                    cboUDF.ID = "cboU_" & dr("aliasID")
                    ' The list is loaded from the field's tableID and FieldID before its first
                    ' entry is selected. A list that stays empty would fail at index 0.
                    PopulateDropDownUDF(cboUDF, dr("tableID"), dr("FieldID"))
                    cboUDF.SelectedIndex = 0
                    For Each dc As DataControlFieldCell In gvList.HeaderRow.Cells
                        If dc.Text = dr("descr") Then
                            e.Row.Cells(count).Controls.Add(cboUDF)
                        End If
                        count += 1
                    Next
                End If
            Next
        End If
    End Sub

#End Region




    ''' <summary>
    ''' The nested grid gvLine gets its rows from the receipt whose key is stored in gvCopyFrom's
    ''' DataKeys at this row's index.
    ''' </summary>
    Protected Sub OnRowDataBoundLine(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim transno As String = gvCopyFrom.DataKeys(e.Row.RowIndex).Value.ToString

            Dim gvProduct As GridView = TryCast(e.Row.FindControl("gvLine"), GridView)
            ' Only receipt lines are selected here; openQty is shown as-is, with no filter on open
            ' quantity.
            gvProduct.DataSource = GetGRPOLine(String.Format("select transno,itemcd,itemnm,openQty,unitprice,grpolId from grpol where transno ='{0}'", SqlText(transno)))
            gvProduct.DataBind()
        End If
    End Sub

    Public Function GetGRPOLine(ByVal query As String) As DataTable
        Dim bp As New BasePage
        Return bp.GetSQLQuery(query, Session("dbName"))
    End Function
    Private Sub btnChoose_Click(sender As Object, e As EventArgs) Handles btnChoose.Click
        ' hdnSelected holds entries like "T1|I1|5|10@T2|I2|3|11@": the trailing "@" is trimmed and
        ' the rest splits into two entries of transno, item code, quantity and line ID.
        Dim strval As String() = hdnSelected.Value.TrimEnd("@").Split("@")
        For i = 0 To strval.Length - 1
            Dim vals() As String = strval(i).Split("|")
            ' Entries with an empty first part are skipped; an entry with fewer than four parts
            ' would fail on the index.
            If vals(0).ToString <> "" Then
                SaveMultipleGRPO(vals(0).ToString, vals(1).ToString, vals(2).ToString, vals(3).ToString)
            End If

        Next
        ' State is saved before the redirect, because Response.Redirect ends this response and the
        ' page is then requested again by its own URL.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Backslashes are doubled before single quotes are doubled, so "O'Neil\" becomes "O''Neil\\"
    ''' for use inside quoted SQL literals.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Convert.ToString turns DBNull and Nothing into an empty string, so null columns are written
    ''' as ''.
    ''' </summary>
    Private Function SqlValue(ByVal value As Object) As String
        Return SqlText(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' The itemcode and qty parameters do not affect the query; the copied quantity comes from the
    ''' receipt line's open quantity.
    ''' </summary>
    Sub SaveMultipleGRPO(ByVal transno As String, itemcode As String, qty As String, grpolID As String)
        Dim sqlStr As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim dtInv As New DataTable

        sqlStr = "select p.itemcd,  "
        sqlStr += "      p.itemcd,  "
        sqlStr += "      p.itemnm,  "
        sqlStr += "      p.openqty,  "
        sqlStr += "      p.uomCode,  "
        sqlStr += "      p.unitprice,  "
        sqlStr += "      p.currencyCode,  "
        sqlStr += "      p.exchangeRate,  "
        sqlStr += "      p.qty,  "
        sqlStr += "      p.grpolID,  "
        sqlStr += "      p.lnstatus,  "
        sqlStr += "      p.wrhse,  "
        sqlStr += "      p.UoMCode,  "
        ' ifnull defaults give fixed values such as 0, 1, '' or 'N' in place of nulls, so the
        ' insert below writes them rather than empty strings.
        sqlStr += "      ifnull(p.discount, 0) as discount, "
        sqlStr += "      ifnull(p.discountAmount, 0) as discountAmount, "
        sqlStr += "      ifnull(p.WarrntTmpl, '') as WarrntTmpl, "
        sqlStr += "      p.inventoryUOM,  "
        sqlStr += "      ifnull(p.ItemsPerUnit,1) as ItemsPerUnit,  "
        sqlStr += "      p.taxCode,  "
        sqlStr += "      p.taxAmount,  "
        sqlStr += "      p.lineTotalLocal,  "
        sqlStr += "      p.lineCurrency,  "
        sqlStr += "      p.lineTotalForeign,  "
        sqlStr += "      ifnull(i.isSalesBom,0) as isSalesBom,  "
        sqlStr += "      ifnull(p.bomID,0) as bomID,  "
        sqlStr += "      ifnull(p.bomClass,'') as bomClass,  "
        sqlStr += "      ifnull(p.vatinc,'N') as vatinc,  "
        sqlStr += "      ifnull(ocrCode,'') as ocrCode,  "
        sqlStr += "      ifnull(ocrCode2,'') as ocrCode2,  "
        sqlStr += "      ifnull(ocrCode3,'') as ocrCode3,  "
        sqlStr += "      ifnull(ocrCode4,'') as ocrCode4,  "
        sqlStr += "      ifnull(ocrCode5,'') as ocrCode5 "
        sqlStr += "From grpol p "
        sqlStr += "Left Join Item I on p.itemcd = I.itmcode "
        ' Only the single receipt line with the given grpolID that still has open quantity is
        ' copied; a fully received line returns no rows and inserts nothing.
        sqlStr += "where p.transno='" & SqlText(transno) & "' and grpolID = '" & SqlText(grpolID) & "' and p.openqty > 0 "
        sqlStr += "Order by p.dtAdded "
        dt = bp.GetSQLQuery(sqlStr, Session("dbName"))

        For Each dr In dt.Rows
            ' The new invoice line gets an empty transno and lnstatus and is tagged with the
            ' session's branch and user. serno takes the item code, and qty takes the full open
            ' quantity. basedFrom 'GRPO', basedTransNo and basedLineID link the line back to its
            ' source receipt line.
            sqlStr = "Insert Into apinvoicel (" _
                & " transno, " _
                & " brcode, " _
                & " usercd, " _
                & " serno, " _
                & " itemcd, " _
                & " itemnm, " _
                & " unitprice, " _
                & " currencyCode, " _
                & " exchangeRate, " _
                & " qty, " _
                & " lnstatus, " _
                & " wrhse, " _
                & " UoMCode, " _
                & " discount, " _
                & " discountAmount, " _
                & " WarrntTmpl, " _
                & " inventoryUOM, " _
                & " ItemsPerUnit, " _
                & " taxCode, " _
                & " taxAmount, " _
                & " lineTotalLocal, " _
                & " lineCurrency, " _
                & " lineTotalForeign, " _
                & " basedFrom, " _
                & " basedTransNo, " _
                & " basedLineID, " _
                & " bomID, " _
                & " bomClass, " _
                & " vatinc, " _
                & " ocrCode, " _
                & " ocrCode2, " _
                & " ocrCode3, " _
                & " ocrCode4, " _
                & " ocrCode5 " _
                & " ) " _
                & "Values (" _
                & " '', " _
                & " '" & SqlValue(Session("brcode")) & "', " _
                & " '" & SqlValue(Session("usercd")) & "', " _
                & " '" & SqlText(Trim(dr("itemcd"))) & "', " _
                & " '" & SqlText(Trim(dr("itemcd"))) & "', " _
                & " '" & SqlText(Trim(dr("itemnm"))) & "', " _
                & " '" & CDbl(dr("unitprice")) & "', " _
                & " '" & SqlValue(dr("currencyCode")) & "', " _
                & " '" & CDbl(dr("exchangeRate")) & "', " _
                & " '" & CDbl(dr("openqty")) & "', " _
                & " '', " _
                & " '" & SqlValue(dr("wrhse")) & "', " _
                & " '" & SqlValue(dr("UoMCode")) & "', " _
                & " '" & SqlValue(dr("discount")) & "', " _
                & " '" & SqlValue(dr("discountAmount")) & "', " _
                & " '" & SqlValue(dr("WarrntTmpl")) & "', " _
                & " '" & SqlValue(dr("inventoryUOM")) & "', " _
                & " '" & SqlValue(dr("ItemsPerUnit")) & "', " _
                & " '" & SqlValue(dr("taxCode")) & "', " _
                & " '" & SqlValue(dr("taxAmount")) & "', " _
                & " '" & SqlValue(dr("lineTotalLocal")) & "', " _
                & " '" & SqlValue(dr("lineCurrency")) & "', " _
                & " '" & SqlValue(dr("lineTotalForeign")) & "', " _
                & " 'GRPO', " _
                & " '" & SqlText(transno) & "', " _
                & " '" & SqlValue(dr("grpolID")) & "', " _
                & " '" & SqlValue(dr("bomID")) & "', " _
                & " '" & SqlValue(dr("bomClass")) & "', " _
                & " '" & SqlValue(dr("vatinc")) & "', " _
                & " '" & SqlValue(dr("ocrCode")) & "', " _
                & " '" & SqlValue(dr("ocrCode2")) & "', " _
                & " '" & SqlValue(dr("ocrCode3")) & "', " _
                & " '" & SqlValue(dr("ocrCode4")) & "', " _
                & " '" & SqlValue(dr("ocrCode5")) & "' " _
                & " ) "

            ' Each row is a separate statement with no surrounding transaction, so a failure part
            ' way leaves the earlier inserts in place.
            bp.RunSQL(sqlStr, Session("dbName"))
        Next

        ' The receipt header is read again for every selected line, so when several receipts are
        ' chosen, the header fields end up showing the last one processed.
        sqlStr = "select    transno, " _
            & "    brcode, " _
            & "    status, " _
            & "    transDate, " _
            & "    remarks, " _
            & "    deliveryDate, " _
            & "    docType, " _
            & "    documentDate, " _
            & "    Vendorcode, " _
            & "    ifnull(v.Vendorname,'') as Vendorname, " _
            & "    ifnull(p.exchangeRate,'0') as exchangeRate, " _
            & "    ifnull(p.currencyCode,'') as currencyCode, " _
            & "    p.paymentTerms, " _
            & "    VendorRefNo, " _
            & "    totalBeforeDiscount, " _
            & "    discount, " _
            & "    freight, " _
            & "    tax, " _
            & "    buyer, " _
            & "    totalPaymentDue, " _
            & "    totalPaymentDue as amountBalance " _
            & "From grpoh p Left Join Vendor V on p.Vendorcode = V.code " _
            & "Where p.transno='" & SqlText(Trim(transno)) & "'"
        dtInv = bp.GetSQLQuery(sqlStr, Session("dbName"))
        For Each dr In dtInv.Rows
            ' Remarks are replaced, not appended, so only the most recent source transno appears.
            txtRemarks.Text = "Based From: " & transno
            txtDeliveryDate.Text = Format(CDate(dr("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dr("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = dr("Vendorcode")
            txtVendorName.Text = dr("Vendorname")
            txtVendorRefNo.Text = dr("VendorRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dr("freight")), 2)
            txtTax.Text = dr("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr("totalPaymentDue")), 2)
            ' Setting SelectedValue requires the value to be among the list's items.
            cboPaymentTerms.SelectedValue = dr("paymentTerms")
            cboCurrency.SelectedValue = dr("currencyCode")
            txtExchangeRate.Text = FormatPrice(dr("exchangeRate"))
            cboDocType.SelectedValue = dr("docType")

            ' Only the first header row is used; if none is found, the form fields are left
            ' unchanged.
            Exit For
        Next
    End Sub

End Class
