' Handles the Add button of the serial-number popup on a return form by validating the entry and
' inserting one serialtrans row marked 'RETURN' for the session's transNo. The entry is checked
' first against osri rows with status 0, then for an empty serial, then for a non-numeric
' quantity, and finally against the item quantity. Values read from the selected gvList row are
' passed to PopulateSerialAndBatches after the insert so the popup list refreshes. Every path
' registers ShowSerialPop(), so the popup reappears after the postback.
Imports System.Web.UI
Imports AjaxControlToolkit
Imports QCore
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Needs gvList to have a selected row. Validation failures set lblSerialPopStat and stop
    ''' before any write, so at most one serialtrans row is inserted per click.
    ''' </summary>
    Protected Sub btnManualAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnManualAddSerialNoPop.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sql As String = ""
        ' Nullable so that a missing or unparseable expiration date can be written as SQL null
        ' instead of a default date.
        Dim exp As Date?

        ' Read before any validation, so a click with no selected row fails here on SelectedRow
        ' being Nothing.
        Dim itemtype As String = UCase(gvList.SelectedRow.Cells(9).Text)

        ' TryCast yields Nothing when the found control is not a Label. Both labels are
        ' dereferenced only at the refresh call after a successful insert.
        Dim lbl As Label = TryCast(gvList.SelectedRow.Cells(2).FindControl("lblDellID"), Label)
        Dim lblWrhse As Label = TryCast(gvList.SelectedRow.Cells(2).FindControl("lblWrhse"), Label)

        ' The lookup uses the trimmed serial and counts only rows with status=0. It runs before
        ' the empty-serial check, so a blank entry is looked up first.
        sql = "select serialno from osri where serialno='" & MySqlHelper.EscapeString(Trim(txtSerialNoPop.Text)) & "' and status=0 "

        dt = bp.GetSQLQuery(sql, Session("dbname"))

        ' Any matching row blocks the add. The popup is reopened and keeps the typed values so the
        ' user can correct them.
        If dt.Rows.Count > 0 Then
            lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        Else
            ' Only text that IsDate accepts is stored. Anything else leaves exp as Nothing, which
            ' later becomes null in the INSERT.
            If IsDate(txtExpirationDate.Text) Then
                exp = txtExpirationDate.Text
            Else
                exp = Nothing
            End If
            lblSerialPopStat.Text = ""
            If Trim(txtSerialNoPop.Text) = "" Then
                lblSerialPopStat.Text = "Adding Failed! Please enter a serial no."
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Else
                If Not IsNumeric(txtQtyPop.Text) Then
                    lblSerialPopStat.Text = "Adding Failed! Please enter a valid numeric value."
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Else
                    ' The batch quantity may equal the item quantity but not exceed it. For
                    ' example, 5 against an item quantity of 3 is rejected, while 3 against 3
                    ' passes.
                    If CDbl(txtQtyPop.Text) > CDbl(txtItemQtyPop.Text) Then
                        lblSerialPopStat.Text = "Adding Failed! The qty for this batch must not be greater than the qty indicated for the item."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                    Else
                        ' With the quantity box enabled, qty and remQty both become the entered
                        ' quantity times items per unit. For example, 4 × 12 stores 48 in each, so
                        ' the remaining quantity starts equal to the full quantity.
                        If txtQtyPop.Enabled = True Then
                            sql = "Insert Into serialtrans" & _
                                    " (" & _
                                    "    fromModule," & _
                                    "    transNo," & _
                                    "    itemCode," & _
                                    "    serialNo," & _
                                    "    qty," & _
                                    "    remQty," & _
                                    "    expirationdate," & _
                                    "    LID," & _
                                    "    isActive," & _
                                    "    addedByUser," & _
                                    "    dtAdded" & _
                                    "  ) Values" & _
                                    " (" & _
                                    "     'RETURN'," & _
                                    "    '" & MySqlHelper.EscapeString(Trim(Session("transNo"))) & "'," & _
                                    "    '" & MySqlHelper.EscapeString(Trim(txtItemCodePop.Text)) & "'," & _
                                    "    '" & MySqlHelper.EscapeString(Trim(txtSerialNoPop.Text)) & "'," & _
                                    "    '" & CDbl(txtQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text) & "'," & _
                                    "    '" & CDbl(txtQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text) & "', " & _
                                    "    " & IIf(Not IsNothing(exp), "'" & Format(exp, "yyyy-MM-dd") & "'", "null") & ", " & _
                                    "   '" & MySqlHelper.EscapeString(txtLineIDPop.Text) & "'," & _
                                    "   '1', " & _
                                    "   '" & MySqlHelper.EscapeString(Trim(Session("usercd"))) & "', " & _
                                    "   now() " & _
                                    ")"
                        Else
                            ' With the quantity box disabled, the entered quantity is ignored and
                            ' both qty and remQty are fixed at 1.
                            sql = "Insert Into serialtrans" & _
                                   " (" & _
                                   "    fromModule," & _
                                   "    transNo," & _
                                   "    itemCode," & _
                                   "    serialNo," & _
                                   "    qty," & _
                                   "    remQty," & _
                                   "    expirationdate," & _
                                   "    LID," & _
                                   "    isActive," & _
                                   "    addedByUser," & _
                                   "    dtAdded" & _
                                   "  ) Values" & _
                                   " (" & _
                                   "     'RETURN'," & _
                                   "    '" & MySqlHelper.EscapeString(Trim(Session("transNo"))) & "'," & _
                                   "    '" & MySqlHelper.EscapeString(Trim(txtItemCodePop.Text)) & "'," & _
                                   "    '" & MySqlHelper.EscapeString(Trim(txtSerialNoPop.Text)) & "'," & _
                                   "    '1'," & _
                                   "    '1', " & _
                                   "    " & IIf(Not IsNothing(exp), "'" & Format(exp, "yyyy-MM-dd") & "'", "null") & ", " & _
                                   "   '" & MySqlHelper.EscapeString(txtLineIDPop.Text) & "'," & _
                                   "   '1', " & _
                                   "   '" & MySqlHelper.EscapeString(Trim(Session("usercd"))) & "', " & _
                                   "   now() " & _
                                   ")"
                        End If

                        ' After the insert, the serial box is cleared so the next entry starts
                        ' empty. The item code is kept because the refresh below still reads it.
                        bp.RunSQL(sql, Session("dbName"))
                        txtSerialNoPop.Text = ""

                        lblSerialPopStat.Text = ""

                        ' Reloads the serial and batch list for the same item and transaction,
                        ' using the item type and the two labels captured from the selected row.
                        PopulateSerialAndBatches(txtItemCodePop.Text, Session("transNo"), itemtype, lbl.Text, lblWrhse.Text)
                        ' Reopens the popup after a successful add so further serials can be
                        ' entered without reselecting the row.
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)
                    End If
                End If
            End If
        End If
    End Sub

End Class
