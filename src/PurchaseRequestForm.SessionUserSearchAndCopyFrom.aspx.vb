Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' CommandArgument is read as "lineID;itemCode;bomID", so it needs at least three parts
    ''' separated by semicolons. For example, "7;FG;3" deletes every line with bomID 3 for the
    ''' session's transaction and user, while "7;ABC;0" deletes only the line whose lineID is 7.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim strSQL As String = ""
        Dim objLogin As New BasePage

        Dim LineAndItem = TryCast(sender, LinkButton)
        Dim myarray() As String

        Dim cLine As String
        Dim cItemCode As String
        Dim cbomID As String

        myarray = LineAndItem.CommandArgument.ToString.Split(";")

        cLine = myarray(0)
        cItemCode = myarray(1)
        cbomID = myarray(2)

        ' Because And does not short-circuit, the bomID string is always compared with 0. That
        ' comparison converts the string to a number, so the third part must be numeric even when
        ' the item code is not FG.
        If cItemCode = "FG" And cbomID > 0 Then
            strSQL = "Delete From purchaseRequestl Where bomID='" & MySqlHelper.EscapeString(Trim(cbomID)) & "' " & _
                    "      and transno='" & Session("transNo") & "'" & _
                    "      and usercd = '" & Session("usercd") & "' "

            objLogin.RunSQL(strSQL, Session("dbName"))

        Else

            strSQL = "Delete From purchaseRequestl Where lineID='" & MySqlHelper.EscapeString(Trim(cLine)) & "' "

            objLogin.RunSQL(strSQL, Session("dbName"))

        End If

        ' The redirect reloads the page as a fresh request, so the header values typed so far are
        ' first copied into session. GetSession is the method that reads them back into the
        ' controls.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Both strings go as given into single-quoted JavaScript literals passed to the client-side
    ''' AlertMessage function. Because the key is "Alert", only one such block is registered per
    ''' request.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & _
            message & "', '" & messageHeading & "');", True)
    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' An empty transNo matches the draft lines that OnSelectedCopyFromIndexChanged inserts
        ' with transno '', and DeleteRecord filters on this session value.
        Session("transNo") = ""

        InitializeSession()
        PopulateItems(Nothing)

        ' ClearFields blanks the transaction number and all three dates. The dates and the new
        ' number must therefore be assigned after this call, as they are below.
        ClearFields()
        EnableFields(True)

        ' All three dates start as today's date in MM/dd/yyyy, the same format ViewData uses to
        ' display stored dates.
        txtTransDate.Text = VB.Format(Now, "MM/dd/yyyy")
        txtValidUntil.Text = VB.Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = VB.Format(Now, "MM/dd/yyyy")

        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        ' The buttons are switched to their state for a new, unposted document. Post and Cancel
        ' are shown, while Print, Close and Add New are hidden.
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False

        btnCopyFrom.Visible = True
        btnAddNew.Visible = False

        lnkSearchUser.Style("display") = "inline"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' The keys are set to empty strings rather than removed. GetSession's Nothing check on
    ''' validUntil therefore still passes, and it fills the controls with blanks. The buyer,
    ''' currencyCode and exchangeRate keys written by SaveSession are not touched here.
    ''' </summary>
    Sub InitializeSession()
        Session("validUntil") = ""
        Session("DocumentDate") = ""
        Session("usercode") = ""
        Session("username") = ""
        Session("department") = ""
        Session("refNo") = ""
        Session("docType") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
    End Sub

    ''' <summary>
    ''' Only validUntil is tested. Once it exists, every other key is read, and a key that was never
    ''' set gives Nothing. The department and document type values must exist in their dropdowns, or
    ''' setting SelectedValue throws. Currency and exchange rate are always forced to PHP and 1
    ''' rather than restored.
    ''' </summary>
    Sub GetSession()
        If Not IsNothing(Session("validUntil")) Then

            txtValidUntil.Text = Session("validUntil")
            txtDocumentDate.Text = Session("DocumentDate")
            txtUserCode.Text = Session("usercode")
            txtUserName.Text = Session("username")
            cboDepartment.SelectedValue = Session("department")
            txtRefNo.Text = Session("refNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtBuyer.Text = Session("buyer")
            txtRemarks.Text = Session("Remarks")
            cboDocType.SelectedValue = Session("docType")

            cboCurrency.SelectedValue = "PHP"
            txtExchangeRate.Text = "1"

        End If
    End Sub

    ''' <summary>
    ''' SaveSession is the counterpart of GetSession, and both use the same keys. Most text values
    ''' are trimmed, but buyer is stored as typed. Currency and exchange rate are always stored as
    ''' PHP and 1.
    ''' </summary>
    Sub SaveSession()
        Session("validUntil") = Trim(txtValidUntil.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("usercode") = Trim(txtUserCode.Text)
        Session("username") = Trim(txtUserName.Text)
        Session("department") = cboDepartment.SelectedValue
        Session("refNo") = Trim(txtRefNo.Text)
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("buyer") = txtBuyer.Text
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("currencyCode") = "PHP"
        Session("exchangeRate") = "1"
    End Sub

    ''' <summary>
    ''' The search matches users whose name contains the typed text or whose code equals it exactly.
    ''' An empty search box matches every user name.
    ''' </summary>
    Protected Sub btnSearchUser_Click(sender As Object, e As EventArgs) Handles btnSearchUser.Click
        Dim dt As New DataTable
        Dim objLogin As New BasePage
        Dim strSQL As String = ""
        strSQL = "select usernm as name, " & _
                  "       usercd as code " & _
                  "From users " & _
                  " where usernm like '%" & MySqlHelper.EscapeString(Trim(txtSearchUser.Text).Replace("\", "\\")) & "%' " & _
                  "   or usercd = '" & MySqlHelper.EscapeString(Trim(txtSearchUser.Text)) & "'" & _
                  "Order by usernm "

        dt = objLogin.GetSQLQuery(strSQL, Session("dbName"))
        gvUserList.DataSource = dt
        gvUserList.DataBind()

        ' The postback closes the client-side popup, so ShowSearchvendor is registered to open it
        ' again with the new results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchvendor();", True)
    End Sub

    Protected Sub OnSelectedvendorIndexChanged(sender As Object, e As EventArgs) Handles gvUserList.SelectedIndexChanged
        ' The first grid cell is read as the user code and the second as the name, so the grid's
        ' column layout has to keep that order.
        Dim strCode As String = gvUserList.SelectedRow.Cells(0).Text
        Dim strName As String = gvUserList.SelectedRow.Cells(1).Text

        txtUserCode.Text = strCode
        ' Bound grid cells hold HTML-encoded text, so a name such as "A & B" arrives as "A &amp;
        ' B" and is decoded back here.
        txtUserName.Text = HttpUtility.HtmlDecode(strName)
        cboCurrency.SelectedValue = "PHP"
        txtExchangeRate.Text = "1"

        ' Copy From is enabled only after a user is picked, because SearchOpenTrans puts
        ' txtUserName into its result rows.
        btnCopyFrom.Enabled = True
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchvendor();", True)
    End Sub

    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' This handler does the same as btnSearchTransNo_Click and uses the same filter box. An empty
    ''' filter becomes '%%', which lists every approved transaction.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' The search lists approved aprocurementh headers whose transNo contains the filter, newest
    ''' date first and then highest transNo. The vendorName column is not read from a table: it
    ''' repeats the current txtUserName on every row.
    ''' </summary>
    Sub SearchOpenTrans(mTransNo As String)
        Dim dt As New DataTable
        Dim objLogin As New BasePage
        Dim strSQL As String = ""

        strSQL = "select transNo," & _
              "        date_format(transdate,'%m/%d/%Y') as transdate," & _
              "        '" & MySqlHelper.EscapeString(txtUserName.Text) & "' as vendorName " & _
              "From aprocurementh " & _
              " where `status` = 'Approved'" & _
              "    and transNo like '%" & MySqlHelper.EscapeString(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
              "Order by aprocurementh.transDate desc, transNo desc"

        dt = objLogin.GetSQLQuery(strSQL, Session("dbName"))

        gvCopyFrom.DataSource = dt
        gvCopyFrom.DataBind()

    End Sub

    ''' <summary>
    ''' The selected transaction's open lines are copied into purchaseRequestl as draft rows, with
    ''' transno '' and the session's branch and user. Its header is then loaded into the form, saved
    ''' to session, and the page is redirected so the new lines show.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim strSQL As String = ""
        Dim objLogin As New BasePage
        Dim dt As New DataTable
        Dim dtHead As New DataTable

        Dim strTransNo As String = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty above 0 are copied, and they are ordered by dtAdded so the draft
        ' rows keep the source order.
        strSQL = "select p.itemcd, " & _
                       "       p.itemnm, " & _
                       "       p.qty, " & _
                       "       p.openqty, " & _
                       "       p.UoMCode, " & _
                       "       ifnull(p.unitPrice,0) as uprice, " & _
                       "       (ifnull(p.unitPrice,0) * p.openqty) as totalPrice, " & _
                       " " & _
                       "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
                       "       ifnull(p.bomID,0) as bomID, " & _
                       "       ifnull(p.bomClass,'') as bomClass, " & _
                       "       p.lineID, p.wrhse " & _
                       "From aprocurementl p " & _
                       "Left Join Item I on p.itemcd = I.itmcode " & _
                       "where p.transno='" & MySqlHelper.EscapeString(strTransNo) & "'" & _
                       "and p.openqty > 0 " & _
                       "Order by p.dtAdded "

        dt = objLogin.GetSQLQuery(strSQL, Session("dbName"))

        For Each rw In dt.Rows

            ' Duplicates are checked by item code among this user's drafts in this branch. An item
            ' that is already drafted keeps its existing row. An item that appears twice in the
            ' source is inserted once, because the second pass finds the row the first pass
            ' inserted.
            strSQL = "Select * from purchaseRequestl where transno='' " & _
                     "       and brcode='" & Session("brcode") & "' " & _
                     "       and usercd='" & Session("usercd") & "' " & _
                     "       and itemcd='" & VB.Replace(Trim(rw("itemcd")), "'", "''") & "' "

            dtHead = objLogin.GetSQLQuery(strSQL, Session("dbName"))

            If dtHead.Rows.Count = 0 Then

                ' The draft quantity is the source's remaining openqty, not its original qty. Both
                ' serno and itemcd receive the item code. basedFrom is 'APPP' and basedTransNo
                ' stores the source lineID.
                strSQL = "Insert Into purchaseRequestl (" & _
                            " transno, " & _
                            " brcode, " & _
                            " usercd, " & _
                            " serno, " & _
                            " itemcd, " & _
                            " itemnm, " & _
                            " UoMCode, " & _
                            " qty, " & _
                            " unitPrice, " & _
                            " lnstatus, " & _
                            " wrhse, " & _
                            " basedFrom, " & _
                            " basedTransNo, " & _
                            " dtAdded, " & _
                            " bomClass, " & _
                            " bomID " & _
                            " ) Values ( " & _
                            " '', " & _
                            " '" & Session("brcode") & "', " & _
                            " '" & Session("usercd") & "', " & _
                            " '" & VB.Replace(Trim(rw.Item("itemcd")), "'", "''") & "', " & _
                            " '" & VB.Replace(Trim(rw.Item("itemcd")), "'", "''") & "', " & _
                            " '" & VB.Replace(Trim(rw.Item("itemnm")), "'", "''") & "', " & _
                            " '" & VB.Replace(Trim(rw.Item("UomCode")), "'", "''") & "', " & _
                            " '" & CDbl(rw.Item("openqty")) & "', " & _
                            " '" & CDbl(rw.Item("uprice")) & "', " & _
                            " '', " & _
                            " '" & rw.Item("wrhse") & "', " & _
                            " 'APPP', " & _
                            " '" & rw.Item("lineID") & "', " & _
                            " now(), " & _
                            " '" & rw.Item("bomClass") & "', " & _
                            " '" & rw.Item("bomID") & "' " & _
                            " ) "

                objLogin.RunSQL(strSQL, Session("dbName"))

            End If
        Next

        strSQL = "select    transno," & _
        "    brcode," & _
        "    status," & _
        "    transDate," & _
        "    remarks," & _
        "    deliveryDate," & _
        "    documentDate," & _
        "    vendorCode," & _
        "    ifnull(v.vendorName,'') as vendorName," & _
        "    p.paymentTerms," & _
        "    vendorRefNo," & _
        "    totalBeforeDiscount," & _
        "    discount," & _
        "    freight," & _
        "    tax," & _
        "    buyer," & _
        "    totalPaymentDue " & _
        "From aprocurementh p " & _
        "Left Join vendor V on p.vendorCode = V.code " & _
        "Where p.transno='" & MySqlHelper.EscapeString(Trim(strTransNo)) & "'"

        dt = objLogin.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first header row is used. Remarks are replaced with "Based From: " plus the
        ' source number, and the source deliveryDate fills Valid Until. The vendor code and name
        ' go into the user fields. CDate and CDbl require the dates and totals to be non-null.
        For Each rw In dt.Rows
            txtRemarks.Text = "Based From: " & strTransNo
            txtValidUntil.Text = VB.Format(CDate(rw("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = VB.Format(CDate(rw("documentDate")), "MM/dd/yyyy")
            txtUserCode.Text = rw("vendorCode")
            txtUserName.Text = rw("vendorName")
            txtRefNo.Text = rw("vendorRefNo")

            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(rw("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(rw("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(rw("freight")), 2)
            ' Tax is shown as stored, while the other amounts are formatted to two decimals.
            txtTax.Text = rw("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(rw("totalPaymentDue")), 2)
            txtBuyer.Text = rw("buyer")

            Exit For

        Next

        ' Saving before the redirect lets GetSession restore these copied header values after the
        ' reload. Currency and exchange rate still come back as PHP and 1.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' The search returns only items marked as purchase items, matched by a name substring or the
    ''' exact code. At most 20 are returned, in name order.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim objLogin As New BasePage
        Dim strSQL As String = ""
        strSQL = "select itmnme, " & _
                 "       itmcode " & _
                 "From Item i " & _
                 "where (itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                 "        or itmcode = '" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text)) & "')" & _
                 "   and ( (i.purchaseItem = 1) ) " & _
                 "Order by itmnme Limit 20 "

        dt = objLogin.GetSQLQuery(strSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)

    End Sub

    ''' <summary>
    ''' The transaction's status is set to Closed, every line's open quantity is set to 0, and the
    ''' remaining quantity is taken off committed stock. For example, openqty 5 with itemsperunit 12
    ''' lowers isComitted by 60 on both item and itemBranch. The itemBranch row is matched on the
    ''' session branch and the line's warehouse, and a null itemsperunit counts as 1.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim strSQL As String = ""
        Dim objLogin As New BasePage

        strSQL = "Update purchaseRequesth h " & _
                 "Left Join purchaseRequestl l on h.transNo = l.transNo " & _
                 "Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & Session("brcode") & "' and B.warehouse = l.wrhse " & _
                 "Left Join item i on i.itmcode = l.itemcd " & _
                 "SET " & _
                 "   h.`status` = 'Closed', " & _
                 "   h.`dtClosed` = now(), " & _
                 "   h.`closedByUser` = '" & Session("usercd") & "', " & _
                 "   h.`closedFromModule` = 'Sales Order', " & _
                 "   b.`isComitted` = (b.`isComitted` - (l.`openqty` * ifnull(l.itemsperunit,1))), " & _
                 "   i.`isComitted` = (i.`isComitted` - (l.`openqty` * ifnull(l.itemsperunit,1))), " & _
                 "   l.`openqty` = '0' " & _
                 "Where h.transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "

        objLogin.RunSQL(strSQL, Session("dbName"))

        ' After closing, the user is sent back to the purchase request list instead of reloading
        ' this form.
        Response.Redirect("purchaseRequestListForm.aspx")

    End Sub

End Class
