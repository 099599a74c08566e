Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports MySql.Data
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Checks run in order and stop at the first failure, each showing one popup and returning
    ''' False. They require valid delivery and document dates, no future document date, a vendor
    ''' code and name, and at least one line. Serial- or batch-managed lines need a serial count
    ''' equal to the quantity, with every serial known in OSRI.
    ''' </summary>
    Public Function ValidateFields() As Boolean

        If IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff counts days from the document date to today, so a future date gives a negative
        ' result: tomorrow yields -1 and fails, today yields 0 and passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            'future date
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If


        If Trim(txtVendorCode.Text) = "" Then
            ShowPopupMessage("Please select a supplier.", "No Supplier Selected")
            Return False
        End If

        If Trim(txtVendorName.Text) = "" Then
            ShowPopupMessage("Please select a supplier.", "No Supplier Selected")
            Return False
        End If

        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mFunction As New BasePage

        ' With no transNo, the lines are the draft rows stored with an empty transno and scoped to
        ' this branch and user. Otherwise every line saved under the transaction number is read,
        ' and the newest-first order applies only to drafts.
        If Session("transNo") = "" Then
            mSQL = "select  p.grlID, " & _
                         "       p.serNo, " & _
                         "       p.itemcd, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       ifnull(itemsperunit,1) as itemsperunit, " & _
                         "       ifnull(i.manageItemBy,'NONE') as manageItemBy, " & _
                         "       ifnull(i.bomID,'0') as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass " & _
                         "From goodsreturnl p " & _
                         "Left Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno='' " & _
                         "       and p.brcode='" & Session("brcode") & "'" & _
                         "       and p.usercd='" & Session("usercd") & "' " & _
                         "Order by p.dtAdded desc "
        Else
            mSQL = "select p.grlID, " & _
                         "       p.serNo, " & _
                         "       p.itemcd, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       ifnull(itemsperunit,1) as itemsperunit, " & _
                         "       ifnull(i.manageItemBy,'NONE') as manageItemBy, " & _
                         "       ifnull(i.bomID,'0') as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass " & _
                         "From goodsreturnl p " & _
                         "Left Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno='" & Session("transNo") & "' "
        End If

        mTable = mFunction.GetSQLQuery(mSQL, Session("dbName"))
        If mTable.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        For Each r In mTable.Rows
            ' A line is checked when its item is managed by serial or batch (a missing setting
            ' counts as NONE) and it is either outside a BOM (bomID 0) or a BOM line of class RM.
            ' Other lines pass without serials.
            If UCase(r("manageItemBy")) <> "NONE" And ((r("bomID") = "0") Or (r("bomID") <> "0" And r("bomClass") = "RM")) Then
                Dim mSerialsTable As New DataTable

                Dim mSerials As New DataTable
                ' Serial quantities are summed and divided by items per unit to compare in line
                ' units: itemsperunit 12 with serial rows totalling 24 gives 2, so a line qty of 2
                ' passes and 3 fails. The ifnull makes no serials count as 0, and using
                ' Session("transNo") lets draft lines match serials stored with an empty transno.
                mSQL = "select  ( ifnull(sum(qty),0) /" & CDbl(r("itemsperunit")) & ") as serialCount " & _
                            "From serialtrans p " & _
                            "where p.transno='" & Session("transNo") & "' " & _
                            "       and p.isActive = '1' " & _
                            "       and p.fromModule = 'GRT' " & _
                            "       and p.itemcode ='" & MySqlHelper.EscapeString(CStr(r("itemcd"))) & "' " & _
                            "       and p.LID ='" & MySqlHelper.EscapeString(CStr(r("grlID"))) & "' " & _
                            "       and p.addedByUser='" & Session("usercd") & "' "
                mSerialsTable = mFunction.GetSQLQuery(mSQL, Session("dbName"))

                If mSerialsTable.Rows.Count > 0 Then
                    For Each r1 In mSerialsTable.Rows

                        ' Zero serials and a count that differs from the quantity get separate
                        ' messages.
                        If CDbl(r1("serialCount")) = 0 Then
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        End If
                        If CDbl(r1("serialCount")) <> CDbl(r("qty")) Then
                            ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                            Return False
                        End If
                    Next

                    mSQL = "select itemCode, " & _
                     "serialNo " & _
                     "From serialtrans p " & _
                     "where p.transno='" & Session("transNo") & "' " & _
                     "       and p.isActive = '1' " & _
                     "       and p.fromModule = 'GRT' " & _
                     "       and p.itemcode ='" & MySqlHelper.EscapeString(CStr(r("itemcd"))) & "' " & _
                     "       and p.LID ='" & MySqlHelper.EscapeString(CStr(r("grlID"))) & "' " & _
                     "       and p.addedByUser='" & Session("usercd") & "' "
                    mSerials = mFunction.GetSQLQuery(mSQL, Session("dbName"))

                    ' Every serial recorded for the line must also exist in OSRI for the same
                    ' item; the first one missing stops validation and is named in the message.
                    For Each rs In mSerials.Rows
                        Dim msTables As New DataTable
                        mSQL = "select serialNo " & _
                                "From OSRI " & _
                                "where itemcode ='" & MySqlHelper.EscapeString(CStr(r("itemcd"))) & "'" & _
                                "        and serialNo ='" & MySqlHelper.EscapeString(CStr(rs("serialNo"))) & "' "
                        msTables = mFunction.GetSQLQuery(mSQL, Session("dbName"))

                        If msTables.Rows.Count = 0 Then
                            ShowPopupMessage("Serial no " & rs("serialNo") & " does not exists for item " & r("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                            Return False
                        End If
                    Next

                Else
                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                    Return False
                End If
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Fills the entry row from an item code; only an active purchase item of type Items matches.
    ''' Quantity defaults to 1 either way. A match also sets the description and purchasing UoM and
    ''' moves focus to the quantity box, while no match clears both.
    ''' </summary>
    Public Sub GetItem(ByVal mItemCode As String)
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mFunction As New BasePage


        mSQL = "SELECT  i.itmcode, " & _
               "        i.itmnme, " & _
               "        i.onhold, " & _
               "        ifnull(i.lastPurchasedPrice,0) as unitPrice, " & _
               "        i.invntitem, " & _
               "        i.itmsgrpcod, " & _
               "        i.itmsgrpnam, " & _
               "        i.purchasingUoM, " & _
               "        i.firmname " & _
               "FROM item i where i.isActive = 1 " & _
               "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') )" & _
               "   and  i.itmcode='" & MySqlHelper.EscapeString(Trim(mItemCode)) & "' "


        mTable = mFunction.GetSQLQuery(mSQL, Session("dbName"))

        If mTable.Rows.Count = 0 Then
            txtUom.Text = ""
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            For Each r In mTable.Rows
                txtQty.Text = 1
                txtDescription.Text = r("itmnme")
                txtUom.Text = r("purchasingUoM")
                txtQty.Focus()
                Exit For
            Next
        End If


    End Sub

    ''' <summary>
    ''' Looks up the item owning a serial number in osri and shows its name with quantity 1, leaving
    ''' the item code and UoM boxes unchanged. An unknown serial clears the description.
    ''' </summary>
    Public Sub GetItemBySerial(ByVal serialNo As String)
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mFunction As New BasePage


        mSQL = "SELECT  o.itemcode, " & _
               "        i.itmnme, " & _
               "        i.onhold, " & _
               "        o.`status`, " & _
               "        i.invntitem, " & _
               "        i.itmsgrpcod, " & _
               "        i.itmsgrpnam, " & _
               "        i.firmname " & _
               "FROM osri o " & _
               "Left Join item i on i.itmcode=o.itemcode " & _
               "where o.serialNo='" & MySqlHelper.EscapeString(Trim(serialNo)) & "' "

        mTable = mFunction.GetSQLQuery(mSQL, Session("dbName"))

        If mTable.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            For Each r In mTable.Rows
                txtQty.Text = 1
                txtDescription.Text = r("itmnme")
                Exit For
            Next
        End If

    End Sub

    ''' <summary>
    ''' The next number is the highest trailing six-digit counter among this branch's return headers
    ''' plus one, prefixed with GRET and the branch code.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mNewNo As Long = 0
        Dim mFunction As New BasePage

        Const transPrefix As String = "GRET"

        ' Only the last six characters are cast, so the prefix and branch part do not affect the
        ' maximum; the ifnull turns a branch with no headers into 0.
        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                    "FROM goodsreturnh where brcode='" & Session("brcode") & "'"

        mTable = mFunction.GetSQLQuery(mSQL, Session("dbName"))

        For Each r In mTable.Rows
            mNewNo = r("MaxTrans")
            Exit For
        Next

        ' Example: branch 01 whose highest number is GRET-01-000041 gets GRET-01-000042, and a
        ' branch with no headers gets GRET-01-000001. The number is only returned here, not
        ' stored.
        Return transPrefix & "-" & Session("brcode") & "-" & (mNewNo + 1).ToString.PadLeft(6, "0"c)

    End Function

    ''' <summary>
    ''' Adds the entry row to the draft lines (empty transno, this branch and user) with the main
    ''' warehouse and the upper-cased UoM. CDbl converts price and quantity while the statement is
    ''' built, so both must hold numeric text.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        'INSERT detail
        Dim mSQL As String = ""
        Dim mFunction As New BasePage
        Dim mTable As New DataTable

        ' Service documents force the price to 0. A blank item code inserts a free-text line. An
        ' entered code instead sets the quantity of this user's draft lines with that code,
        ' replacing rather than adding to the old value, and inserts nothing if none exist.
        If cboDocType.SelectedValue = "Service" Then
            txtPrice.Text = "0"
            If Trim(txtItemCode.Text) = "" Then
                mSQL = "Insert Into goodsreturnl " & _
                          "( transno, " & _
                          " brcode, " & _
                          " usercd, " & _
                          " serno, " & _
                          " itemcd, " & _
                          " itemnm, " & _
                          " unitprice, " & _
                          " qty, " & _
                          " itemsperunit, " & _
                          " lnstatus, " & _
                          " wrhse, " & _
                          " UoMCode, " & _
                          " dtAdded " & _
                          " ) Values ( " & _
                          " '', " & _
                          " '" & Session("brcode") & "', " & _
                          " '" & Session("usercd") & "', " & _
                          " '" & MySqlHelper.EscapeString(txtItemCode.Text) & "', " & _
                          " '" & MySqlHelper.EscapeString(txtItemCode.Text) & "', " & _
                          " '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " & _
                          " '" & CDbl(txtPrice.Text) & "', " & _
                          " '" & CDbl(txtQty.Text) & "', " & _
                          " '1', " & _
                          " '', " & _
                          " '" & Session("mainWarehouseCode") & "', " & _
                          " '" & MySqlHelper.EscapeString(Trim(UCase(txtUom.Text))) & "', " & _
                          " now() " & _
                          " ) "
                mFunction.RunSQL(mSQL, Session("dbName"))
            Else
                mSQL = "Update goodsreturnl set  " & _
                        " qty = '" & CDbl(txtQty.Text) & "' " & _
                        "where transno='' " & _
                        "       and brcode='" & Session("brcode") & "' " & _
                        "       and usercd='" & Session("usercd") & "' " & _
                        "       and itemcd='" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "' "
                mFunction.RunSQL(mSQL, Session("dbName"))
            End If
        Else
            ' Item documents always insert a new line, so the same code entered twice gives two
            ' lines. The serno and itemcd columns both take the item code, and items per unit is
            ' fixed at 1.
            mSQL = "Insert Into goodsreturnl " & _
                      "( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " itemsperUnit, " & _
                      " unitprice, " & _
                      " qty, " & _
                      " lnstatus, " & _
                      " wrhse, " & _
                      " UoMCode, " & _
                      " dtAdded " & _
                      " ) Values ( " & _
                      " '', " & _
                      " '" & Session("brcode") & "', " & _
                      " '" & Session("usercd") & "', " & _
                      " '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "', " & _
                      " '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "', " & _
                      " '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " & _
                      " '1', " & _
                      " '" & CDbl(txtPrice.Text) & "', " & _
                      " '" & CDbl(txtQty.Text) & "', " & _
                      " '', " & _
                      " '" & Session("mainWarehouseCode") & "', " & _
                      " '" & MySqlHelper.EscapeString(Trim(UCase(txtUom.Text))) & "', " & _
                      " now() " & _
                      " ) "
            mFunction.RunSQL(mSQL, Session("dbName"))
        End If

        ' The entry boxes are cleared and the header saved to session before redirecting, so the
        ' reload shows an empty entry row with the header intact and a refresh does not insert the
        ' line again.
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        txtUom.Text = ""
        txtPrice.Text = ""

        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

End Class
