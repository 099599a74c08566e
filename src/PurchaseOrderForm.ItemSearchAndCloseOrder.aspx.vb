' Handles item searching and order closing for the purchase order page. The search builds a MySQL
' query from the document type, the vendor code, the warehouse-control session flags and the
' search text, then binds up to 20 rows to gvItemList and opens the popup on the client. Closing
' runs a single multi-table update that marks the order closed and takes its open quantities off
' the branch and item onOrder counts, then leaves for the order list.
Imports QCore.RunSQL
Imports QCore.GetData
Imports QCore.Logs
Imports VBDBHelper
Imports System.Data
Imports QCore
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim DataSource As New DataTable
        Dim bp As New BasePage
        Dim sql As String = ""
        Dim extSQL As String = ""
        Dim catgSQL As String = ""

        Dim vendorcd As String
        Dim vtbl As DataTable
        Dim vrowcount As Integer

        vendorcd = SqlText(txtVendorCode.Text.ToString)
        ' The WHERE on b.`code` drops rows the LEFT JOIN left unmatched, so this counts only items
        ' whose preferred vendor is exactly this code.
        catgSQL = "SELECT * from item a LEFT JOIN vendor b ON a.prefVendor = b.`code` WHERE b.`code` = '" & vendorcd & "'"
        vtbl = bp.GetSQLQuery(catgSQL, Session("dbName"))
        vrowcount = vtbl.Rows.Count

        ' When no item prefers this vendor, the search is not narrowed by vendor at all. For
        ' example, an unknown code returns every active purchase item that matches.
        If vrowcount > 0 Then
            catgSQL = "and i.prefVendor = '" & vendorcd & "' "
        Else
            catgSQL = ""
        End If

        ' Service documents search postable GL accounts instead of items. The aliases itmcode and
        ' itmnme let the same grid columns bind in both cases.
        Select Case cboDocType.SelectedValue
            Case "Service"
                sql = "select acctCode as itmcode, " &
                        "       acctName as itmnme " &
                        "From oact  " &
                        "where Postable = 'Y' " &
                        "    and validFor = 'N' " &
                        "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " &
                        "    and (acctCode like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                        "        or acctName like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') Order by acctCode Limit 20 "
            Case Else
                '-------used to filter the item by its item group-------'
                If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
                    ' This filtering runs only when both the Q_ and U_ warehouse filter session
                    ' flags are "Y". It first checks whether group '165' is linked to this user
                    ' and warehouse in an active control header.
                    sql = "select itemgroupCode FROM warehousecontroll l " &
                          " Left Join warehousecontrolh h on l.code=h.code " &
                          " Where h.isActive = 1 " &
                          "     and l.itemgroupCode = '165' " &
                          "    and h.username = '" & SqlText(Session("usernm")) & "' " &
                          "     and l.whsecode = '" & SqlText(cboWarehouse.SelectedValue) & "' "
                    DataSource = bp.GetSQLQuery(sql, Session("dbName"))

                    ' The item-group restriction applies only when that check finds no row. If
                    ' group '165' is linked, every group stays searchable.
                    If DataSource.Rows.Count = 0 Then


                        extSQL = "   and itmsgrpcod in (select itemgroupCode " &
                                                            "                       FROM warehousecontroll l  " &
                                                            "                        Left Join warehousecontrolh h on l.code=h.code  " &
                                                            "                        Where h.isActive = 1   " &
                                                            "                            and h.username = '" & SqlText(Session("usernm")) & "' " &
                                                            "                            and l.whsecode = '" & SqlText(cboWarehouse.SelectedValue) & "')  "
                    End If
                End If

                ' extSQL and catgSQL each begin with "and", so either one, both or neither can be
                ' appended before Order by.
                sql = "select itmnme, " &
                        "       itmcode From Item i Left Join manufacturer mf on i.firmcode = mf.code where (itmnme like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                        "        or mf.description like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                        "        or itmcode like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%')    and (i.purchaseItem = 1 and i.isactive = 1) " & extSQL & catgSQL & "Order by itmnme Limit 20 "
        End Select

        DataSource = bp.GetSQLQuery(sql, Session("dbName"))

        gvItemList.DataSource = DataSource
        gvItemList.DataBind()
        ' The search popup is opened by client script registered for the postback response, after
        ' the grid has been bound.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim sql As String = ""
        Dim bp As New BasePage

        ' For each order line, onOrder drops in base units: openqty times itemsperunit, with a
        ' null itemsperunit counted as 1. For example, an open quantity of 5 at 12 per unit
        ' removes 60. The itemBranch join is limited to the session branch and the line's
        ' warehouse.
        sql = "Update purchaseorderh h Left Join purchaseorderl l on h.transNo = l.transNo Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & SqlText(Session("brcode")) & "' and B.warehouse = l.wrhse " &
                "Left Join item i on i.itmcode = l.itemcd " &
                "SET " &
                "   h.`status` = 'Closed', " &
                "   h.`dtClosed` = now(), " &
                "   h.`closedByUser` = '" & SqlText(Session("usercd")) & "', " &
                "   h.`closedFromModule` = 'Purchase Order', " &
                "   b.`onOrder` = b.`onOrder` - (l.`openqty` * ifnull(l.itemsperunit,1)) , " &
                "   i.`onOrder` = i.`onOrder` - (l.`openqty` * ifnull(l.itemsperunit,1)) , " &
                "   l.`openqty` = '0' " &
                "Where h.transNo='" & SqlText(Trim(txtTransNo.Text)) & "' "
        bp.RunSQL(sql, Session("dbName"))

        ' Control goes to the list page only after the update call returns.
        Response.Redirect("PurchaseOrderListForm.aspx")
    End Sub

    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        ' Re-derives the order's dates each time a different payment term is selected.
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

    Protected Sub EditRecord(sender As Object, e As EventArgs)
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function SqlText(value As Object) As String
        ' Convert.ToString turns Nothing into an empty string, so a missing session value still
        ' yields text to escape.
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If
End Class
