' Reports inventory movements from a MySQL database, filtered by item, date range, item group and
' warehouse. On a first load the two drop-down lists are filled. The item search fills a pop-up
' grid, and picking a row copies that item's code and name into the filter boxes. Running the
' report builds one SQL query from the current filters, binds it to gvlist2 and locks the filters
' until they are cleared. The sort direction is kept in ViewState, printing hands the filters to
' another page through Session, and a row link opens the source transaction's form.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls.WebControl
Imports MySql.Data.MySqlClient

Public Class InventoryReport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request. For a drop-down list, Text returns the selected value, which is empty
    ''' only while the list has no items. So the lists are filled once, and later postbacks keep the
    ''' user's selection instead of resetting it to "All".
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If cboGrpName.Text = "" Then
            PopulateListCbo()
            PopulateWarehouse()
        End If
    End Sub

    Protected Sub btnClearFilter_Click(sender As Object, e As EventArgs)

    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim sql As String = ""

        ' Matches the trimmed search text anywhere in either the item name or the item code. Empty
        ' text gives '%%', which lists every item.
        sql = "Select itmnme, itmcode from item where itmnme like " & "'%" & MySqlHelper.EscapeString(Trim(txtSearch.Text)) & "%' OR itmcode like " & "'%" & MySqlHelper.EscapeString(Trim(txtSearch.Text)) & "%' "

        dt = base.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
        ' Both lists are rebuilt here; their current selection is kept when it still exists.
        Dim grpSel As String = cboGrpName.SelectedValue
        Dim whSel As String = cboWarehouse.SelectedValue
        PopulateListCbo()
        PopulateWarehouse()
        If cboGrpName.Items.FindByValue(grpSel) IsNot Nothing Then cboGrpName.SelectedValue = grpSel
        If cboWarehouse.Items.FindByValue(whSel) IsNot Nothing Then cboWarehouse.SelectedValue = whSel
        ' The client function ShowSearchCustomer is called after the postback, so the search
        ' pop-up is shown again with the new results.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchCustomer()", True)

    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The code comes from the first cell and the name from the second, so this depends on
        ' gvList's column order.
        Dim itemCode As String = gvList.SelectedRow.Cells(0).Text
        Dim itemName As String = gvList.SelectedRow.Cells(1).Text
        ' Cell text of a bound field arrives HTML-encoded, so "&amp;" is turned back into "&"
        ' before it is shown.
        Dim cc As String = HttpUtility.HtmlDecode(itemName)

        txtItemName.Text = cc
        txtItemCode.Text = itemCode

        Dim base As New BasePage
        Dim dt As New DataTable
        Dim dtdf As New DataTable
        Dim validateSQL As String = ""

        ' Calls the client function HideSearchCustomer once the choice has been copied into the
        ' filter boxes.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Builds the movement query from the current filter controls and binds the result to gvlist2.
    ''' When a sort expression is passed, the direction flips and the rows are sorted in memory;
    ''' without one they keep the query's id order.
    ''' </summary>
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)

        Dim itemCode As String = txtItemCode.Text
        Dim fromDate As String = txtFromDate.Text
        Dim toDate As String = txtToDate.Text
        Dim itemName As String = cboGrpName.Text

        Dim base As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""

        ' VendorCustomerName uses the vendor name first, then the customer name, otherwise an
        ' empty string. QTY shows outgoing stock as text with a leading minus: InQty 0 and OutQty
        ' 5 give "-5", while InQty 3 gives 3.
        sql = "SELECT A.itemcode, "
        sql += "       A.itemname, CASE When IFNULL(v.vendorname, '')<> '' THEN "
        sql += "	v.vendorname WHEN IFNULL(cust.customername, '')<> '' THEN "
        sql += "	cust.customername        "
        sql += " Else        "
        sql += " ''        "
        sql += " End As VendorCustomerName, "
        sql += " wfrom.warehouseName AS warehouseNameFrom, "
        sql += " wto.warehouseName As warehouseNameTO, "
        sql += " CASE WHEN A.InQty = 0 THEN CONCAT('-', A.OutQty) ELSE A.InQty END AS QTY, "
        sql += "       A.fromModule, "
        sql += "       A.transNo, "
        sql += "       A.InQty, "
        sql += "       A.OutQty, "
        sql += "       A.warehouseCode, "
        sql += "       A.beginQty, "
        sql += "       A.endQty, "
        sql += "       DATE_FORMAT(A.dtAdded, '%Y-%m-%d') AS dtAdded "
        sql += "FROM inventorymovement A "
        sql += "LEFT JOIN item B ON A.itemcode = B.itmCode "
        sql += "LEFT JOIN "
        ' Derived table vnd probes every transaction header table by transno. It takes the first
        ' non-empty vendor code (purchasing headers) or customer code (sales headers), the source
        ' warehouse (transfer in, transfer out, goods issue) and the destination warehouse
        ' (transfer in, transfer out, goods receipt). That one code is joined to both vendor and
        ' customer, so whichever table holds it supplies the name. The unqualified fromwarehouse
        ' and toWarehouse in the warehouse joins are vnd's columns. "A.id Is Not NULL" gives a
        ' base condition, so every filter below can simply append "AND ...".
        sql += " ( select " _
            & " CASE" _
            & " WHEN IFNULL(grp.vendorcode,'') <> '' THEN grp.vendorcode" _
            & " WHEN IFNULL(aph.vendorcode,'') <> '' then aph.vendorcode" _
            & " WHEN IFNULL(gret.vendorcode,'') <> '' then gret.vendorcode" _
            & " WHEN IFNULL(apcm.vendorcode,'') <> '' THEN apcm.vendorcode" _
            & " WHEN IFNULL(delh.customerCode,'') <> '' THEN delh.customerCode" _
            & " WHEN IFNULL(reth.customerCode,'') <> '' then reth.customerCode" _
            & " WHEN IFNULL(invh.customerCode,'') <> '' then invh.customerCode" _
            & " WHEN IFNULL(arcm.customerCode,'') <> '' THEN arcm.customerCode" _
            & " ELSE ''" _
            & " END as customerVendorName," _
            & " case when ifnull(tr.fromWarehouse,'') <> '' then tr.fromWarehouse " _
            & " when ifnull(tout.fromWarehouse,'') <> ''  then	tout.fromWarehouse" _
            & " when ifnull(gi.fromWarehouse,'') <> ''  then	gi.fromWarehouse else '' END as fromwarehouse," _
            & " case when ifnull(tr.toWarehouse,'') <> '' then tr.toWarehouse " _
            & " when ifnull(tout.toWarehouse,'') <> ''  then	tout.toWarehouse" _
            & " when ifnull(gr.toWarehouse,'') <> ''  then	gr.toWarehouse else '' END as toWarehouse," _
            & " inv.transno " _
            & "                FROM " _
            & "                inventorymovement inv" _
            & " Left Join grpoh grp ON grp.transno = inv.transno" _
            & " Left Join apinvoiceh aph ON aph.transNO = inv.transno" _
            & " Left Join goodsreturnh gret ON gret.transno = inv.transno" _
            & " Left Join apcreditmemoh apcm ON apcm.transno = inv.transno" _
            & " Left Join deliveryh delh On delh.transno = inv.transNo    " _
            & " Left Join returnh reth ON reth.transNO = inv.transNo  " _
            & "     Left Join invoiceh invh ON invh.transno = inv.transNo " _
            & "     Left Join arcreditmemoh arcm ON arcm.transno = inv.transNo" _
            & " Left Join trinh tr ON tr.transno = inv.transno " _
            & "            Left Join trout tout ON tout.transno = inv.transno " _
            & "        Left Join gissueh gi ON gi.transno = inv.transno " _
            & "          Left Join greceipth gr ON gr.transno = inv.transno " _
            & "        )AS vnd ON vnd.transno = A.transno " _
            & "                        Left Join vendor v ON vnd.customerVendorName = v.`code` " _
            & "   Left Join customer cust ON vnd.customerVendorName = cust.`code` " _
            & "Left Join warehouse wfrom ON wfrom.warehousecode = fromwarehouse " _
            & "Left Join warehouse wto ON wto.warehousecode = toWarehouse " _
            & "WHERE A.id Is Not NULL "


        ' "All" with a capital A is the no-item-filter value, and ClearAll_Click puts it in
        ' txtItemCode. The comparison is case-sensitive, unlike the lower-case "all" used by the
        ' drop-down lists.
        If Not itemCode = "All" Then
            sql += "And A.itemcode = '" & MySqlHelper.EscapeString(itemCode) & "' "
        End If


        ' The date filter applies only when both dates are filled; a single date is ignored. Both
        ' sides are zero-padded year/month/day text, so the text order matches the date order and
        ' BETWEEN includes both end days.
        If Trim(txtFromDate.Text) <> "" And Trim(txtToDate.Text) <> "" Then

            sql += "AND Date_format(A.dtAdded,'%Y/%m/%d') BETWEEN '" & CDate(txtFromDate.Text).ToString("yyyy/MM/dd") _
                                  & "'               AND '" & CDate(txtToDate.Text).ToString("yyyy/MM/dd") & "' "
        End If

        ' The "all" value comes from the first item that PopulateListCbo adds.
        If Not cboGrpName.Text = "all" Then
            sql += "AND B.itmsgrpcod = '" & MySqlHelper.EscapeString(cboGrpName.SelectedValue) & "' "
        End If

        ' The "all" value comes from the first item that PopulateWarehouse adds.
        If Not cboWarehouse.Text = "all" Then
            sql += "AND A.warehouseCode = '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "' "
        End If


        ' Grouping by item, transaction and warehouse merges rows that the header joins repeated
        ' for one movement.
        sql += "Group By A.itemcode,A.transNO,A.warehouseCode ORDER BY A.id ASC "

        dt = base.GetSQLQuery(sql, Session("dbName"))

        If Not sortExpression Is Nothing Then
            Dim dataview As DataView = dt.AsDataView()
            ' The stored direction flips before use. On the first sort, the default "ASC" becomes
            ' "DESC", so the column sorts descending; the next sort ascends. One direction is
            ' shared by all columns.
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")
            dataview.Sort = sortExpression & " " & SortDirection
            gvlist2.DataSource = dataview
        Else
            gvlist2.DataSource = dt
        End If

        gvlist2.DataBind()
    End Sub

    ''' <summary>
    ''' After the report is shown, the date and list filters are disabled. They stay locked until
    ''' ClearAll_Click turns them back on.
    ''' </summary>
    Protected Sub btnsearchPopulate_Click(sender As Object, e As EventArgs)
        PopulateList()
        txtFromDate.Enabled = False
        txtToDate.Enabled = False
        A2.Visible = False
        cboGrpName.Enabled = False
        cboWarehouse.Enabled = False

    End Sub

    ''' <summary>
    ''' Clearing the list drops its selection. Each rebuild starts with "All"/"all" followed by one
    ''' item per item group. This is why btnSearch_Click saves and restores the selection around the
    ''' call.
    ''' </summary>
    Sub PopulateListCbo(Optional ByVal sortExpression As String = Nothing)

        Dim base As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim validateSQL As String = ""

        sql = "select shortname,code from itemgroup"

        dt = base.GetSQLQuery(sql, Session("dbName"))

        cboGrpName.Items.Clear()
        cboGrpName.Items.Add(New ListItem("All", "all"))
        For Each row In dt.Rows
            cboGrpName.Items.Add(New ListItem(row("shortname"), row("code")))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the warehouse list in the same way: "All"/"all" first, then one item per warehouse
    ''' keyed by its code.
    ''' </summary>
    Sub PopulateWarehouse(Optional ByVal sortExpression As String = Nothing)

        Dim base As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim validateSQL As String = ""

        sql = "select warehouseName, warehouseCode FROM warehouse"

        dt = base.GetSQLQuery(sql, Session("dbName"))

        cboWarehouse.Items.Clear()
        cboWarehouse.Items.Add(New ListItem("All", "all"))
        For Each row In dt.Rows
            cboWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next

    End Sub

    ''' <summary>
    ''' Reverses btnsearchPopulate_Click. It re-enables the filters and empties the grid by binding
    ''' Nothing. It also resets the item code to "All" and rebuilds both lists, which puts them back
    ''' on "All".
    ''' </summary>
    Protected Sub ClearAll_Click(sender As Object, e As EventArgs)
        txtFromDate.Enabled = True
        txtToDate.Enabled = True
        A2.Visible = True
        cboGrpName.Enabled = True
        cboWarehouse.Enabled = True

        gvlist2.DataSource = Nothing
        gvlist2.DataBind()

        txtFromDate.Text = ""
        txtItemCode.Text = "All"
        txtToDate.Text = ""
        PopulateListCbo()
        PopulateWarehouse()
    End Sub

    Protected Sub gvlist2_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)

        ' The grid holds no data between postbacks, so the query runs again for the new page. No
        ' sort expression is passed, so paging returns to id order.
        gvlist2.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    ''' <summary>
    ''' The current filters are stored in Session under keys that the opened report page is expected
    ''' to read. For the lists, Text is the selected value: "all" or a code.
    ''' </summary>
    Protected Sub btnPrint_Click(sender As Object, e As EventArgs)

        Session("txtFromDate") = txtFromDate.Text
        Session("txtToDate") = txtToDate.Text
        Session("vitmcd") = txtItemCode.Text
        Session("vitmgrp") = cboGrpName.Text
        Session("vwrhse") = cboWarehouse.Text

        ' The report opens in a new browser window from the client side, so this page and its
        ' filters stay as they are.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../ReportInventory.aspx','_blank')", True)

    End Sub

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' Each sort click queries again and flips the shared direction inside PopulateList.
        PopulateList(e.SortExpression)
    End Sub

    ''' <summary>
    ''' The direction lives in ViewState, so it survives postbacks of this page only. It reads "ASC"
    ''' until it is first set.
    ''' </summary>
    Private Property SortDirection() As String

        Get
            Return If(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Sub RedirectToDocument(ByVal sender As Object, e As EventArgs)
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim sql As String = ""
        Dim tnum As String = ""
        Dim modFrom As String = ""

        ' CommandArgument must hold "transNo;module". Without a semicolon, str(1) is out of range
        ' and an exception is raised.
        Dim str As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";"C)
        tnum = str(0)
        modFrom = str(1)

        ' The transaction number is stored before any module check, so each target form finds it
        ' in Session. An unknown module opens nothing but still leaves the value set.
        Session("transNo") = tnum

        ' Only the GRPO case reads the database first. It stores the header's status and number
        ' for that form, and opens the form only when a matching header row exists.
        If modFrom = "GRPO" Then
            sql = "SELECT `status` FROM GRPOH WHERE transNo = '" & MySqlHelper.EscapeString(Trim(tnum)) & "'"
            dt = base.GetSQLQuery(sql, Session("dbName"))
            If dt.Rows.Count > 0 Then
                Session("grpotransNo") = tnum
                Session("stat") = dt.Rows(0).Item("status").ToString
                ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Purchasing/GoodsReceiptPurchaseOrderForm.aspx','_blank')", True)
            End If
        ElseIf modFrom = "GOODS RETURN" Then
            ' This and the later branches open their form directly and rely on Session("transNo")
            ' being set.
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Purchasing/GoodsReturnForm.aspx','_blank')", True)
        ElseIf modFrom = "APCM" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Purchasing/apcreditMemoForm.aspx','_blank')", True)
        ElseIf modFrom = "AP" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Sales/APNewInvoiceForm.aspx','_blank')", True)
        ElseIf modFrom = "DELIVERY" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Sales/DeliveryForm.aspx','_blank')", True)
        ElseIf modFrom = "RETURNS" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Sales/NewReturnForm.aspx','_blank')", True)
        ElseIf modFrom = "AR" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Sales/ARInvoiceForm.aspx','_blank')", True)
        ElseIf modFrom = "ARCM" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Sales/ARCreditMemoForm.aspx','_blank')", True)
        ElseIf modFrom = "TI" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Inventory/TransferInForm.aspx','_blank')", True)
        ElseIf modFrom = "TO" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Inventory/TransferOutForm.aspx','_blank')", True)
        ElseIf modFrom = "GI" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Inventory/GoodsIssueForm.aspx','_blank')", True)
        ElseIf modFrom = "GR" Then
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../../Inventory/GoodsReceiptForm.aspx','_blank')", True)
        End If
    End Sub
End Class
