Imports MySql.Data.MySqlClient

Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Stages one request line for the item under the session's transNo (blank while the request
    ''' is new), branch and user, the way PopulateItems reads the lines back. A blank UoM takes the
    ''' item's purchasing UoM. An item with a bill of materials is added as its FG line plus one RM
    ''' line per component, with qty times the component qty. An unknown item code adds nothing.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String, ByVal mQty As Double, ByVal mUoMCode As String, ByVal mUnitPrice As Double, ByVal mDiscount As Double, ByVal mWarehouse As String, ByVal mBasedFrom As String, ByVal mBasedTransNo As String)
        Dim strSQL As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim uomCode As String = Trim(UCase(mUoMCode))
        Dim inventoryUoM As String = ""
        Dim itemsPerUnit As Double = 1
        Dim bomID As String = "0"
        Dim bomClass As String = ""

        strSQL = "Select ifnull(i.itmnme,'') as itmnme, " &
                 "       ifnull(i.purchasingUoM,'') as purchasingUoM, " &
                 "       ifnull(i.inventoryUoM,'') as inventoryUoM, " &
                 "       ifnull(i.numinbuy,1) as conversion, " &
                 "       ifnull(i.bomID,0) as bomID " &
                 "From item i where i.itmcode = @itemcd "
        dt = GetQueryTable(strSQL, New MySqlParameter("@itemcd", Trim(mItemcode)))
        If dt.Rows.Count = 0 Then Exit Sub

        Dim dr As DataRow = dt.Rows(0)
        ' Items per unit follows the same rule as Apply Changes: the item's conversion only when
        ' both units are set and differ.
        If uomCode = "" Then uomCode = Trim(UCase(dr("purchasingUoM")))
        inventoryUoM = Trim(UCase(dr("inventoryUoM")))
        If Trim(UCase(dr("purchasingUoM"))) <> "" And inventoryUoM <> "" And Trim(UCase(dr("purchasingUoM"))) <> inventoryUoM Then
            itemsPerUnit = dr("conversion")
        End If
        If CDbl(dr("bomID")) > 0 Then
            bomID = dr("bomID").ToString()
            bomClass = "FG"
        End If

        If IsNumeric(txtExchangeRate.Text) = False Then txtExchangeRate.Text = "1"
        ' Discount is a percent of qty times price. No tax code is set until Apply Changes.
        Dim lineTotalLocal As Double = (mUnitPrice * mQty) - (mUnitPrice * mQty * (mDiscount / 100))

        strSQL = "Insert Into purchaseRequestl (transno, brcode, usercd, serno, itemcd, itemnm, unitprice, currencyCode, exchangeRate, " &
                 " qty, lnstatus, wrhse, UoMCode, discount, inventoryUOM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, " &
                 " lineTotalForeign, basedFrom, basedTransNo, bomID, bomClass, dtAdded) " &
                 "Values (@transno, @brcode, @usercd, @itemcd, @itemcd, @itemnm, @unitprice, 'PHP', @exchangeRate, " &
                 " @qty, '', @wrhse, @UoMCode, @discount, @inventoryUoM, @ItemsPerUnit, '', 0, @lineTotalLocal, @lineCurrency, " &
                 " @lineTotalForeign, @basedFrom, @basedTransNo, @bomID, @bomClass, now()) "

        Using cn As MySqlConnection = bp.GetConnection(Session("dbName"))
            cn.Open()
            Using cmd As New MySqlCommand(strSQL, cn)
                With cmd.Parameters
                    .AddWithValue("@transno", Session("transNo") & "")
                    .AddWithValue("@brcode", Session("brcode") & "")
                    .AddWithValue("@usercd", Session("usercd") & "")
                    .AddWithValue("@itemcd", Trim(mItemcode))
                    .AddWithValue("@itemnm", dr("itmnme"))
                    .AddWithValue("@unitprice", mUnitPrice)
                    .AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                    .AddWithValue("@qty", mQty)
                    .AddWithValue("@wrhse", mWarehouse & "")
                    .AddWithValue("@UoMCode", uomCode)
                    .AddWithValue("@discount", mDiscount)
                    .AddWithValue("@inventoryUoM", inventoryUoM)
                    .AddWithValue("@ItemsPerUnit", itemsPerUnit)
                    .AddWithValue("@lineTotalLocal", lineTotalLocal)
                    .AddWithValue("@lineCurrency", cboCurrency.SelectedValue)
                    .AddWithValue("@lineTotalForeign", lineTotalLocal * CDbl(txtExchangeRate.Text))
                    .AddWithValue("@basedFrom", mBasedFrom & "")
                    .AddWithValue("@basedTransNo", mBasedTransNo & "")
                    .AddWithValue("@bomID", bomID)
                    .AddWithValue("@bomClass", bomClass)
                End With
                cmd.ExecuteNonQuery()

                If bomClass = "FG" Then
                    ' The components share the FG line's bomID, warehouse and source, and are
                    ' priced at the item's unit price.
                    cmd.CommandText = "Insert Into purchaseRequestl (transno, brcode, usercd, serno, itemcd, itemnm, unitprice, currencyCode, exchangeRate, " &
                        " qty, lnstatus, wrhse, UoMCode, discount, inventoryUOM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, " &
                        " lineTotalForeign, basedFrom, basedTransNo, bomID, bomClass, dtAdded) " &
                        "Select @transno, @brcode, @usercd, b.itemcode, b.itemcode, ifnull(i.itmnme,''), ifnull(i.unitprice,0), 'PHP', @exchangeRate, " &
                        " (@qty * b.qty), '', @wrhse, ifnull(b.UoM,''), 0, ifnull(i.inventoryUoM,''), 1, '', 0, (ifnull(i.unitprice,0) * @qty * b.qty), @lineCurrency, " &
                        " (ifnull(i.unitprice,0) * @qty * b.qty * @exchangeRate), @basedFrom, @basedTransNo, @bomID, 'RM', now() " &
                        "From bomrawmaterials b Left Join Item i on i.itmcode = b.itemcode " &
                        "Where b.bomID = @bomID "
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

End Class
