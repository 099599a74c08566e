Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function EscapeSqlText(value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function
#End If

    ''' <summary>
    ''' Fills the edit popup from the picked search row. The code and description come from the
    ''' first two cells and are HTML-decoded, since GridView cell text is encoded (for example
    ''' "&amp;amp;" becomes "&amp;"). The unit price and sales unit then come from the item table.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged
        Dim itemCode As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(0).Text)
        Dim itemDesc As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(1).Text)

        txtItemCode.Text = itemCode
        txtDescription.Text = itemDesc

        Dim dt As New DataTable
        Dim base As New BasePage
        Dim strQuery As String = ""

        ' The item must be active and a sales item. A null unitPrice reads as 0. The prclst join
        ' adds no selected column.
        strQuery = "SELECT " & _
                       " i.itmcode, " & _
                       "        i.itmnme, " & _
                       "        i.onhold, " & _
                       "        i.salesUoM, " & _
                       "        ifnull(i.unitPrice,0) as unitPrice, " & _
                       "        i.invntitem, " & _
                       "        i.itmsgrpcod, " & _
                       "        i.itmsgrpnam, " & _
                       "        i.firmname " & _
                       "FROM item i Left Join prclst p on i.itmcode=p.itemcode And listname = 'Regular Purchase Price'" & _
                       " where i.isActive = 1 " & _
                       "   and ( (i.salesItem = 1) ) " & _
                       "   and  i.itmcode='" & EscapeSqlText(Trim(itemCode)) & "' "

        dt = base.GetSQLQuery(strQuery, Session("dbName"))

        ' Only the first matching row is used. With no match, the price, unit and quantity boxes
        ' keep their old text. The quantity starts at 1, and FormatNumber gives two decimals, so
        ' 12.5 becomes "12.50".
        For Each row In dt.Rows
            txtPrice.Text = FormatNumber(CDbl(row("unitPrice")), 2)
            txtUoM.Text = row("salesUoM")
            txtQty.Text = 1
            Exit For
        Next

        ' After the postback, client script hides the search popup and opens the edit popup.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim strQuery As String = ""
        Dim base As New BasePage
        ' Closing is allowed only for three listed user codes. Any other session user gets the
        ' authorization message.
        If Session("usercd") = "manager" Or Session("usercd") = "jdoe" Or Session("usercd") = "asmith" Then

            strQuery = "SELECT * 
                         FROM deliveryl
                         WHERE transNo = '" & EscapeSqlText(Trim(txtTransNo.Text)) & "' 
                         AND basedTransNo IS NULL "
            Dim dt As DataTable = base.GetSQLQuery(strQuery, Session("dbName"))

            ' Closing goes ahead when at least one line of the delivery has a null basedTransNo.
            ' If every line has one, or the delivery has no lines, the error message shows
            ' instead.
            If dt.Rows.Count > 0 Then
                ' One joined update marks the header closed, recording the time, user and module.
                ' It also sets openQty to 0 on every line of that transaction.
                strQuery = "UPDATE deliveryh A 
                     LEFT JOIN deliveryl B ON A.transNo = B.transNo 
                     SET A.`status` = 'Closed',
                         A.dtClosed = NOW(),
                         A.closedByUser = '" & Session("usercd") & "',
                         A.closedFromModule = 'Delivery',
                         B.openQty = 0 
                     WHERE A.transNo = '" & EscapeSqlText(Trim(txtTransNo.Text)) & "' "
                base.RunSQL(strQuery, Session("dbName"))
                ShowPopupMessage("Delivery closed Successfully!", "Document Closed")

                ' ViewData runs only after the update, so it sees the closed record.
                ViewData()
            Else
                ShowPopupMessage("You can not closed document that has been linked to other documents!", "Closing Document Error")
            End If


        Else
            ShowPopupMessage("You are not authorized to cancel this document.", "Authorization Error")
        End If
    End Sub

    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        ' Passes the newly selected payment term value to PopulateDates.
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

End Class
