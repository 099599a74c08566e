' Handles the purchase quotation page's copy-from, item search, line edit and close actions. It
' builds MySQL text and runs it through a BasePage instance's GetSQLQuery or RunSQL against the
' database named in Session("dbName"). Copying from a purchase request inserts that request's open
' lines as quotation lines, fills the header text boxes, saves the session and reloads the page.
' Item search fills a grid and opens a popup, and picking an item or an edit link fills the edit
' popup's fields. Text values from the session, grids and text boxes pass through SqlText before
' being spliced into quoted SQL literals.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Copies the purchase request picked in gvCopyFrom. It reads the request's lines, writes one
    ''' quotation line per open line, then loads the request header into the form.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim strSQL As String = ""
        Dim x As New BasePage
        Dim qdrecord As New DataTable
        Dim qdrecord2 As New DataTable

        ' The first grid cell holds the request's transaction number. It is used both to filter
        ' the lines and as basedTransNo on each inserted line.
        Dim transNo As String = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are read, in the order they were added, so fully
        ' received request lines are not copied.
        strSQL = "select p.serNo, " &
                    "       p.itemcd, " &
                    "       p.itemnm, " &
                    "       p.lineID, " &
                    "       p.openqty, " &
                    "       p.uomCode, " &
                    "       p.unitprice, " &
                    "       p.currencyCode, " &
                    "       p.exchangeRate, " &
                    "       p.qty, " &
                    "       p.lnstatus, " &
                    "       p.wrhse, " &
                    "       p.UoMCode, " &
                    "       p.discount, " &
                    "       p.inventoryUOM, " &
                    "       p.ItemsPerUnit, " &
                    "       p.taxcode as taxCode, " &
                    "       p.taxAmount, " &
                    "       p.lineTotalLocal, " &
                    "       p.lineCurrency, " &
                    "       p.lineTotalForeign, " &
                    "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                    "       ifnull(p.bomID,0) as bomID, " &
                    "       ifnull(p.bomClass,'') as bomClass, " &
                    "       ifnull(ocrCode,'') as ocrCode, " &
                    "       ifnull(ocrCode2,'') as ocrCode2, " &
                    "       ifnull(ocrCode3,'') as ocrCode3, " &
                    "       ifnull(ocrCode4,'') as ocrCode4, " &
                    "       ifnull(ocrCode5,'') as ocrCode5 " &
                    "From PurchaseRequestl p " &
                    "Left Join Item I on p.itemcd = I.itmcode " &
                    "where p.transno='" & SqlText(transNo) & "'" &
                    "and p.openqty > 0 " &
                    "Order by p.dtAdded "

        qdrecord = x.GetSQLQuery(strSQL, Session("dbName"))


        ' Each open request line becomes one PurchaseQuotationl row with an empty transno and
        ' lnstatus. Its qty is the request line's openqty, not its original qty. basedFrom 'PR',
        ' basedTransNo and basedLineID record the source line.
        For Each qdrow In qdrecord.Rows
            strSQL = "Insert Into PurchaseQuotationl ( " &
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
                     " ocrCode, " &
                     " ocrCode2, " &
                     " ocrCode3, " &
                     " ocrCode4, " &
                     " ocrCode5 " &
                 " ) Values ( " &
                     " '', " &
                     " '" & SqlText(Session("brcode")) & "', " &
                     " '" & SqlText(Session("usercd")) & "', " &
                     " '" & SqlText(Trim(qdrow("itemcd"))) & "', " &
                     " '" & SqlText(Trim(qdrow("itemcd"))) & "', " &
                     " '" & SqlText(Trim(qdrow("itemnm"))) & "', " &
                     " '" & CDbl(qdrow("unitprice")) & "', " &
                     " '" & SqlText(qdrow("currencyCode")) & "', " &
                     " '" & CDbl(qdrow("exchangeRate")) & "', " &
                     " '" & CDbl(qdrow("openqty")) & "', " &
                     " '', " &
                     " '" & SqlText(qdrow("wrhse")) & "', " &
                     " '" & SqlText(qdrow("UoMCode")) & "', " &
                     " '" & SqlText(qdrow("discount")) & "', " &
                     " '" & SqlText(qdrow("inventoryUOM")) & "', " &
                     " '" & SqlText(qdrow("ItemsPerUnit")) & "', " &
                     " '" & SqlText(qdrow("taxCode")) & "', " &
                     " '" & SqlText(qdrow("taxAmount")) & "', " &
                     " '" & SqlText(qdrow("lineTotalLocal")) & "', " &
                     " '" & SqlText(qdrow("lineCurrency")) & "', " &
                     " '" & SqlText(qdrow("lineTotalForeign")) & "', " &
                     " 'PR', " &
                     " '" & SqlText(transNo) & "', " &
                     " '" & SqlText(qdrow("lineID")) & "', " &
                     " '" & SqlText(qdrow("bomID")) & "', " &
                     " '" & SqlText(qdrow("bomClass")) & "', " &
                     " '" & SqlText(qdrow("ocrCode")) & "', " &
                     " '" & SqlText(qdrow("ocrCode2")) & "', " &
                     " '" & SqlText(qdrow("ocrCode3")) & "', " &
                     " '" & SqlText(qdrow("ocrCode4")) & "', " &
                     " '" & SqlText(qdrow("ocrCode5")) & "' " &
                     " ) "
            ' Each insert runs on its own as the loop goes, so a failure partway through leaves
            ' the earlier lines already inserted.
            x.RunSQL(strSQL, Session("dbName"))
        Next
        ' Header columns of the same request are read after the lines, to fill the form's header
        ' fields.
        strSQL = "select    transno," &
                "    brcode," &
                "    status," &
                "    transDate," &
                "    remarks," &
                "    validUntilDate," &
                "    documentDate," &
                "    RefNo," &
                "    totalBeforeDiscount," &
                "    discount," &
                "    freight," &
                "    tax," &
                "    buyer," &
                "    totalPaymentDue " &
                "From PurchaseRequesth p Where p.transno='" & SqlText(Trim(transNo)) & "'"


        qdrecord2 = x.GetSQLQuery(strSQL, Session("dbName"))


        ' Only the first header row is used because of the Exit For below. If no header row
        ' exists, the header text boxes keep their current values.
        For Each qdrow2 In qdrecord2.Rows

            ' Remarks are replaced, not appended, so any text already typed there is lost.
            txtRemarks.Text = "Based From: " & transNo
            ' The request's validUntilDate goes into the delivery date box, formatted as
            ' MM/dd/yyyy.
            txtDeliveryDate.Text = Format(CDate(qdrow2("validUntilDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(qdrow2("documentDate")), "MM/dd/yyyy")
            txtvendorRefNo.Text = (qdrow2("RefNo"))
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(qdrow2("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(qdrow2("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(qdrow2("freight")), 2)
            txtTax.Text = (qdrow2("tax"))
            txtTotalPaymentDue.Text = FormatNumber(CDbl(qdrow2("totalPaymentDue")), 2)
            txtBuyer.Text = (qdrow2("buyer"))


            Exit For
        Next
        ' The form state is saved before the redirect because Response.Redirect ends this request.
        ' The page then reloads at the same URL as a fresh GET.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Searches sales items whose name contains the typed text or whose code equals it exactly. It
    ''' binds the matches to gvItemList and opens the search popup through the client function
    ''' ShowSearchItem.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim x As New BasePage
        Dim strSQL As String = ""
        ' The backslash is doubled before SqlText escapes it again, so it stays literal in LIKE.
        ' For example, typing a\b becomes a\\b, then a\\\\b in SQL text, which MySQL reads as the
        ' LIKE pattern a\\b, matching one literal backslash.
        strSQL = "select itmnme, " &
                "       itmcode From Item i where (itmnme like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                "        or itmcode = '" & SqlText(Trim(txtSearchItem.Text)) & "')" &
                "    and ( (i.salesItem = 1) ) " &
                "Order by itmnme "
        dt = x.GetSQLQuery(strSQL, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()
        ScriptManager.RegisterClientScriptBlock(
            Me.Page,
            GetType(Page),
            "Popup",
            "ShowSearchItem();",
            True)
    End Sub
    ''' <summary>
    ''' Takes the item picked in the search grid, fills the edit fields with its code, name, price
    ''' and purchasing UoM, and swaps the search popup for the edit popup.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged

        Dim code As String = gvItemList.SelectedRow.Cells(0).Text
        Dim desc As String = gvItemList.SelectedRow.Cells(1).Text

        ' GridView bound fields are HTML-encoded by default, so text like "A &amp; B" is decoded
        ' back to "A & B".
        txtItemCode.Text = HttpUtility.HtmlDecode(code)
        txtDescription.Text = HttpUtility.HtmlDecode(desc)

        ' Fill Up Other Info

        Dim qdrecord As New DataTable
        Dim x As New BasePage
        Dim strsql As String = ""

        ' The item must be active and a sales item. The price comes from item.unitPrice, with a
        ' null price read as 0.
        strsql = "SELECT  i.itmcode, " &
                        "        i.itmnme, " &
                        "        i.onhold, " &
                        "        ifnull(i.unitPrice,0) as unitPrice, " &
                        "        i.invntitem, " &
                        "        i.itmsgrpcod, " &
                        "        i.purchasingUoM, " &
                        "        i.itmsgrpnam, " &
                        "        i.firmname " &
                        "FROM item i " &
                        "Left Join prclst p on i.itmcode=p.itemcode and listname = 'Regular Purchase Price' " &
                        "where i.isActive = 1 " &
                        "   and ( (i.salesItem = 1) ) " &
                        "   and  i.itmcode='" & SqlText(Trim(code)) & "' "

        qdrecord = x.GetSQLQuery(strsql, Session("dbName"))

        ' Only the first matching row is used. If none matches, for example for an inactive item,
        ' price, UoM and quantity keep their earlier values.
        For Each qdrow In qdrecord.Rows
            txtPrice.Text = FormatNumber(CDbl(qdrow("unitPrice")), 2)
            txtUoM.Text = (qdrow("purchasingUoM"))
            ' A newly picked item always starts with quantity 1.
            txtQty.Text = 1
            Exit For
        Next

        ' Both client functions run in one script block: HideSearchItem first, then ShowEditPop.
        ScriptManager.RegisterClientScriptBlock(
            Me.Page,
            GetType(Page),
            "HidePop",
            "HideSearchItem(); ShowEditPop();",
            True)
    End Sub
    ''' <summary>
    ''' Fills the edit popup from the clicked LinkButton's CommandArgument. The argument needs at
    ''' least five semicolon-separated fields.
    ''' </summary>
    Protected Sub EditRecord(sender As Object, e As EventArgs)

        Dim strsql As String = ""
        Dim x As New BasePage

        ' CommandArgument is read as code;desc;qty;price;uom. A semicolon inside the description
        ' is kept by reading the last three fields from the end.
        Dim data As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";"c)
        txtItemCode.Text = data(0)
        ' For example, "A01;Bolt; M6;2;1.5;PCS" splits into 6 parts. The description joins parts 1
        ' to 2 back into "Bolt; M6", qty is "2", price is "1.5" and UoM is "PCS".
        txtDescription.Text = String.Join(";", data, 1, data.Length - 4)
        ' Quantity is shown with 6 decimals and price with 2, so the example above displays
        ' 2.000000 and 1.50.
        txtQty.Text = FormatNumber(CDbl(data(data.Length - 3)), 6)
        txtPrice.Text = FormatNumber(CDbl(data(data.Length - 2)), 2)
        txtUoM.Text = data(data.Length - 1)

        ScriptManager.RegisterClientScriptBlock(
            Me.Page,
            GetType(Page),
            "ShowEditPop",
            "ShowEditPop();",
            True)

    End Sub


    ''' <summary>
    ''' Closes the quotation in txtTransNo with one multi-table update, then returns to the
    ''' quotation list.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim strSQL As String = ""
        Dim x As New BasePage

        ' Besides marking the header Closed with a close time and user, this update subtracts each
        ' line's openqty from the committed quantity in itemBranch (for the session branch and the
        ' line's warehouse) and in item. It then sets the line's openqty to 0.
        strSQL = "Update PurchaseQuotationh h " &
                 "Left Join PurchaseQuotationl l on h.transNo = l.transNo " &
                 "Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & SqlText(Session("brcode")) & "' and B.warehouse = l.wrhse " &
                 "Left Join item i on i.itmcode = l.itemcd " &
                "SET " &
                "   h.`status` = 'Closed', " &
                "   h.`dtClosed` = now(), " &
                "   h.`closedByUser` = '" & SqlText(Session("usercd")) & "', " &
                "   h.`closedFromModule` = 'Sales Order', " &
                "   b.`isComitted` = (b.`isComitted` - l.`openqty`), " &
                "   i.`isComitted` = (i.`isComitted` - l.`openqty`), " &
                "   l.`openqty` = '0' " &
                "Where h.transNo='" & SqlText(Trim(txtTransNo.Text)) & "' "
        x.RunSQL(strSQL, Session("dbName"))
        Response.Redirect("PurchaseQuotationListForm.aspx")
    End Sub


    ''' <summary>
    ''' Passes the chosen payment term's value to PopulateDates whenever the selection changes.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

    ''' <summary>
    ''' Converts the value to a string, giving "" for Nothing or DBNull. It then applies
    ''' MySqlHelper.EscapeString, which escapes quotes and backslashes so the result can sit inside
    ''' a single-quoted MySQL literal.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
