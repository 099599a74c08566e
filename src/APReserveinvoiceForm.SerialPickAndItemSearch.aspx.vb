' Handles the pick-and-search postbacks of the AP reserve invoice page: the serial/batch pick
' popup, the item search popup, item selection, closing the transaction and changing payment
' terms. Item search fills gvItemList and reopens its popup. Picking a row loads the item's price
' and UoM and switches to the edit popup. The serial popup checks the checked rows against the
' required qty, then replaces this user's pending serialtrans rows for the item. All database work
' uses the connection named by Session("dbName"), and user, branch, warehouse and transNo values
' also come from Session.
Imports BeldeTix.ModuleFunctions
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Math

Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Makes two passes over gvSerial. The first validates every checked row and sums the selected
    ''' qty, and nothing is written unless every check passes. Each failure registers ShowSerialPop
    ''' again so the popup reopens after the postback.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""

        Dim totalSelected As Double = 0
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' TryCast returns Nothing if the control in cell 0 is not a CheckBox.
                Dim chkRow = TryCast(row.Cells(0).FindControl("chkRow"), System.Web.UI.WebControls.CheckBox)
                If chkRow.Checked Then
                    Dim serialNoPop As String = row.Cells(1).Text
                    Dim remainingQtyPop As String = row.Cells(3).Text
                    Dim selectedQtyPop As String = TryCast(row.Cells(4).FindControl("txtSelected"), System.Web.UI.WebControls.TextBox).Text
                    ' IsNumeric runs before any CDbl so bad text shows a message instead of
                    ' throwing. A zero qty on one row is allowed, but a total of zero is rejected
                    ' below.
                    If Not IsNumeric(selectedQtyPop) OrElse CDbl(selectedQtyPop) < 0 Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & serialNoPop
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    ' Compares against the remaining qty shown in cell 3 of the grid, not a fresh
                    ' database value.
                    If CDbl(selectedQtyPop) > CDbl(remainingQtyPop) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & serialNoPop & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    totalSelected += CDbl(selectedQtyPop)
                End If
            End If
        Next
        ' The label shows the unrounded total, formatted to 6 decimals.
        lblTotalSelected.Text = FormatNumber(totalSelected, 6)
        ' The checked rows must add up to exactly the required qty. For example, with 10 required,
        ' 4 + 6 passes, 4 + 5 is "not equal" and 4 + 7 is "over selected". Both sides are
        ' rounded to the 6 decimals shown before they are compared.
        totalSelected = Round(totalSelected, 6)
        If totalSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf totalSelected > Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf totalSelected <> Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim sql As String = ""
        Dim data2 As New DataTable
        Dim base As New BasePage

        sql = ""
        'delete all added serialtrans
        sql = "Delete From serialtrans " &
        " Where itemcode = '" & Replace(Replace(txtItemCodePop.Text, "\", "\\"), "'", "''") & "' " & _
        "   and addedByUser = '" & Session("usercd") & "' " & _
        "   and isActive = '1' " & _
        "   and fromModule = 'APRI' " & _
        "   and transNo = '' "
        ' Deleting first means a repeated submit replaces the earlier picks instead of adding to
        ' them. Only active APRI rows for this item and user with an empty transNo are removed.
        base.RunSQL(sql, Session("dbName"))

        ' This second pass runs only after every row and the total have passed validation.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow = TryCast(row.Cells(0).FindControl("chkRow"), System.Web.UI.WebControls.CheckBox)
                If chkRow.Checked Then
                    Dim serialNoPop As String = row.Cells(1).Text
                    Dim remainingQtyPop As String = row.Cells(3).Text
                    Dim selectedQtyPop As String = TryCast(row.Cells(4).FindControl("txtSelected"), System.Web.UI.WebControls.TextBox).Text
                    Dim expDatePopC As Object
                    ' Cell 2 holds the expiration date. Text that is not a date, such as a blank
                    ' cell, is stored as SQL null.
                    If IsDate(row.Cells(2).Text) Then
                        expDatePopC = CDate(row.Cells(2).Text)
                    Else
                        expDatePopC = Nothing
                    End If

                    ' qty stores the picked amount and remQty the remaining amount shown at pick
                    ' time. In each string value, backslashes are doubled and then single quotes
                    ' are doubled, so that MySQL reads the literal back as typed.
                    sql = ""
                    'insert same serial but with different transno
                    sql = "Insert Into serialtrans ( " & _
                    "   fromModule, " & _
                    "   transNo, " & _
                    "   itemCode, " & _
                    "   serialNo, " & _
                    "   qty, " & _
                    "   remQty, " & _
                    "   expirationdate, " & _
                    "   isActive, " & _
                    "   addedByUser, " & _
                    "   dtAdded " & _
                    " ) Values ( " & _
                    "    'APRI', " & _
                    "   '" & Trim(Session("transNo")) & "', " & _
                    "   '" & Replace(Replace(Trim(txtItemCodePop.Text), "\", "\\"), "'", "''") & "', " & _
                    "   '" & Replace(Replace(Trim(serialNoPop), "\", "\\"), "'", "''") & "', " & _
                    "   '" & CDbl(selectedQtyPop) & "', " & _
                    "   '" & CDbl(remainingQtyPop) & "', " & _
                    "    " & IIf(Not IsNothing(expDatePopC), "'" & Format(expDatePopC, "yyyy-MM-dd") & "'", "null") & ", " & _
                    "   '1', " & _
                    "   '" & Trim(Session("usercd")) & "', " & _
                    "   now() " & _
                    ")"
                    ' Each checked row is inserted with its own RunSQL call.
                    base.RunSQL(sql, Session("dbName"))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lists purchase items whose name or code contains the search text, sorted by name.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim data As New DataTable
        Dim base As New BasePage
        Dim sql As String = ""

        ' Backslashes become four because MySQL strips one level when it reads the string literal
        ' and another when it reads the LIKE pattern. For example, A\B is sent as A\\\\B and
        ' matches a literal A\B. Percent and underscore are not escaped, so they still act as
        ' wildcards.
        Dim searchText As String = Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''")

        sql = "select itmnme, " & _
        "       itmcode " & _
        "From Item i " & _
        "where (itmnme like '%" & searchText & "%' " & _
        "       OR itmcode LIKE '%" & searchText & "%') " & _
        "   And ( (i.purchaseItem = 1) ) " & _
        "Order by itmnme "

        data = base.GetSQLQuery(sql, Session("dbName"))
        gvItemList.DataSource = data
        gvItemList.DataBind()

        ' The client popup closes on postback, so it is shown again to display the bound results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Runs when a row in gvItemList is selected. It fills the item fields, then loads the price
    ''' and UoM for that code.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged
        ' GridView HTML-encodes bound cell text, so both values are decoded before use.
        Dim itmcode As String = gvItemList.SelectedRow.Cells(0).Text
        Dim itmdesc As String = gvItemList.SelectedRow.Cells(1).Text

        txtItemCode.Text = HttpUtility.HtmlDecode(itmcode)
        txtDescription.Text = HttpUtility.HtmlDecode(itmdesc)

        Dim data As New DataTable
        Dim base As New BasePage
        Dim sql As String = ""

        ' The unit price comes from item.lastPurchasedPrice, with null turned into 0. Only active
        ' purchase items match.
        sql = "SELECT " & _
        " i.itmcode, " & _
        "        i.itmnme, " & _
        "        i.onhold, " & _
        "        i.salesUoM, " & _
        "        ifnull(i.lastPurchasedPrice,0) as unitPrice, " & _
        "        i.invntitem, " & _
        "        i.itmsgrpcod, " & _
        "        i.itmsgrpnam, " & _
        "        i.firmname " & _
        "FROM item i " & _
        "Left Join prclst p on i.itmcode=p.itemcode And listname = 'Regular Purchase Price' " & _
        "where i.isActive = 1 " & _
        "   and ( (i.purchaseItem = 1) ) " & _
        "   and  i.itmcode='" & Replace(Replace(Trim(HttpUtility.HtmlDecode(itmcode)), "\", "\\"), "'", "''") & "' "
        data = base.GetSQLQuery(sql, Session("dbName"))

        ' Only the first row is used. If no row matches, price, UoM and qty keep their earlier
        ' values.
        For Each row As Object In data.Rows
            txtPrice.Text = FormatNumber(CDbl(row("unitPrice")), 2)
            txtUoM.Text = row("salesUoM")
            ' A newly picked item starts with qty 1.
            txtQty.Text = 1
            Exit For
        Next

        ' The search popup is hidden before the edit popup is shown in the same client script.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Closes the transaction in txtTransNo with one UPDATE, then goes back to the list page.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim sql As String = ""
        Dim base As New BasePage

        ' This single multi-table UPDATE closes the header and, for each item, subtracts the
        ' total open qty of its lines from the committed qty on the item and on its itemBranch row, then
        ' zeroes the open qty. Only the itemBranch row for the session's branch and
        ' fgWarehouseCode is touched; lines without such a row leave branch commitment unchanged.
        sql = "Update apinvoiceh h " & _
            "Left Join apinvoicel l on h.transNo = l.transNo " & _
            "Left Join (select itemcd, sum(openqty) as openqty from apinvoicel where transNo='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "' group by itemcd) s on s.itemcd = l.itemcd " & _
            "Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & Session("brcode") & "' and B.warehouse = '" & Session("fgWarehouseCode") & "' " & _
            "Left Join item i on i.itmcode = l.itemcd " & _
            "SET " & _
            "   h.`status` = 'Closed', " & _
            "   h.`dtClosed` = now(), " & _
            "   h.`closedByUser` = '" & Session("usercd") & "', " & _
            "   h.`closedFromModule` = 'Sales Order', " & _
            "   b.`isComitted` = (b.`isComitted` - s.`openqty`), " & _
            "   i.`isComitted` = (i.`isComitted` - s.`openqty`), " & _
            "   l.`openqty` = '0' " & _
            "Where h.transNo='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "' "
        ' The header, line, item and itemBranch changes all come from this one statement.
        base.RunSQL(sql, Session("dbName"))

        ' The redirect runs only after RunSQL has returned.
        Response.Redirect("APReserveInvoiceListForm.aspx")
    End Sub


    ''' <summary>
    ''' Recomputes the page's dates from the newly selected payment term value.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub
End Class
