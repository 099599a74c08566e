Imports MySql.Data.MySqlClient

Partial Public Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Stages one plan line for the item: qty 1 at the item's unit price, in the header warehouse,
    ''' under the session's transNo (blank while the plan is new), branch and user, the way
    ''' PopulateItems reads the lines back. An item with a bill of materials is added as its FG line
    ''' plus one RM line per component. An unknown item code adds nothing.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim strSQL As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim uomCode As String = ""
        Dim inventoryUoM As String = ""
        Dim itemsPerUnit As Double = 1
        Dim bomID As String = "0"
        Dim bomClass As String = ""

        strSQL = "Select ifnull(i.itmnme,'') as itmnme, " &
                 "       ifnull(i.unitprice,0) as unitprice, " &
                 "       ifnull(i.purchasingUoM,'') as purchasingUoM, " &
                 "       ifnull(i.inventoryUoM,'') as inventoryUoM, " &
                 "       ifnull(i.numinbuy,1) as conversion, " &
                 "       ifnull(i.bomID,0) as bomID " &
                 "From item i where i.itmcode = @itemcd "

        Using cn As MySqlConnection = bp.GetConnection(Session("dbName"))
            Using cmd As New MySqlCommand(strSQL, cn)
                cmd.Parameters.AddWithValue("@itemcd", Trim(mItemcode))
                Using adp As New MySqlDataAdapter(cmd)
                    adp.Fill(dt)
                End Using
            End Using
        End Using
        If dt.Rows.Count = 0 Then Exit Sub

        Dim dr As DataRow = dt.Rows(0)
        ' Units follow the same rules as Apply Changes: none for services, else the item's
        ' conversion only when both units are set and differ.
        If cboDocType.SelectedValue <> "Service" Then
            uomCode = Trim(UCase(dr("purchasingUoM")))
            inventoryUoM = Trim(UCase(dr("inventoryUoM")))
            If uomCode <> "" And inventoryUoM <> "" And uomCode <> inventoryUoM Then
                itemsPerUnit = dr("conversion")
            End If
        End If
        If CDbl(dr("bomID")) > 0 Then
            bomID = dr("bomID").ToString()
            bomClass = "FG"
        End If

        If IsNumeric(txtExchangeRate.Text) = False Then txtExchangeRate.Text = "1"

        strSQL = "Insert Into Procurementl (transno, brcode, usercd, serno, itemcd, itemnm, unitprice, currencyCode, exchangeRate, " &
                 " qty, lnstatus, wrhse, UoMCode, discount, inventoryUOM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, " &
                 " lineTotalForeign, bomID, bomClass, dtAdded) " &
                 "Values (@transno, @brcode, @usercd, @itemcd, @itemcd, @itemnm, @unitprice, 'PHP', @exchangeRate, " &
                 " 1, '', @wrhse, @UoMCode, 0, @inventoryUoM, @ItemsPerUnit, '', 0, @unitprice, @lineCurrency, " &
                 " (@unitprice * @exchangeRate), @bomID, @bomClass, now()) "

        Using cn As MySqlConnection = bp.GetConnection(Session("dbName"))
            cn.Open()
            Using cmd As New MySqlCommand(strSQL, cn)
                With cmd.Parameters
                    .AddWithValue("@transno", Session("transNo") & "")
                    .AddWithValue("@brcode", Session("brcode") & "")
                    .AddWithValue("@usercd", Session("usercd") & "")
                    .AddWithValue("@itemcd", Trim(mItemcode))
                    .AddWithValue("@itemnm", dr("itmnme"))
                    .AddWithValue("@unitprice", CDbl(dr("unitprice")))
                    .AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                    .AddWithValue("@wrhse", cboWarehouse.SelectedValue)
                    .AddWithValue("@UoMCode", uomCode)
                    .AddWithValue("@inventoryUoM", inventoryUoM)
                    .AddWithValue("@ItemsPerUnit", itemsPerUnit)
                    .AddWithValue("@lineCurrency", cboCurrency.SelectedValue)
                    .AddWithValue("@bomID", bomID)
                    .AddWithValue("@bomClass", bomClass)
                End With
                cmd.ExecuteNonQuery()

                If bomClass = "FG" Then
                    ' The components share the FG line's bomID and warehouse. Their totals are what
                    ' PopulateItems sums for the plan.
                    cmd.CommandText = "Insert Into Procurementl (transno, brcode, usercd, serno, itemcd, itemnm, unitprice, currencyCode, exchangeRate, " &
                        " qty, lnstatus, wrhse, UoMCode, discount, inventoryUOM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, " &
                        " lineTotalForeign, bomID, bomClass, dtAdded) " &
                        "Select @transno, @brcode, @usercd, b.itemcode, b.itemcode, ifnull(i.itmnme,''), ifnull(i.unitprice,0), 'PHP', @exchangeRate, " &
                        " b.qty, '', @wrhse, ifnull(b.UoM,''), 0, ifnull(i.inventoryUoM,''), 1, '', 0, (ifnull(i.unitprice,0) * b.qty), @lineCurrency, " &
                        " (ifnull(i.unitprice,0) * b.qty * @exchangeRate), @bomID, 'RM', now() " &
                        "From bomrawmaterials b Left Join Item i on i.itmcode = b.itemcode " &
                        "Where b.bomID = @bomID "
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

End Class
