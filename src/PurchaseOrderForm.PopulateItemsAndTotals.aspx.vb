' Loads the purchase order lines into the gvList grid and works out the document totals shown
' beside it. PopulateItems picks one of four line queries, based on whether the document type is
' "Service" and whether a transaction number has been entered. It binds the result, sets which
' columns are visible, then reads the same lines again to add up tax and line totals.
' ComputeTotalPaymentDue then turns those totals into the amount due. OnSorting re-runs
' PopulateItems with a sort expression, and the SortDirection property keeps the current direction
' in view state between postbacks. ShowAndHideDimension renames or hides the dimension columns
' using the dimension table.
Imports System.Data
Imports System.Web.UI.WebControls
Imports VBDBHelper
Imports QCore
Imports BeldeTix.QRoles
Imports System.Net.Mail
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports System.Web.Configuration

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads the active flag and description of each of the five dimensions, then walks the given
    ''' row's cells. A cell whose text is exactly "Dimension N" gets that dimension's description
    ''' when its flag is "1"; otherwise the grid column at the same position is hidden. Cells with
    ''' any other text are left alone, so this only affects a row whose cells still hold those
    ''' placeholder names.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dtTable As DataTable = New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim dim1 As String = ""
        Dim dim2 As String = ""
        Dim dim3 As String = ""
        Dim dim4 As String = ""
        Dim dim5 As String = ""

        Dim dim1Desc As String = ""
        Dim dim2Desc As String = ""
        Dim dim3Desc As String = ""
        Dim dim4Desc As String = ""
        Dim dim5Desc As String = ""

        ' Returns every dimension row in dimcode order. A null active flag becomes 0 and a null
        ' description becomes an empty string, so the loop below never reads DBNull.
        strSQL = "Select dimName, " & _
                 "      ifnull(dimActive,0) as dimActive, " & _
                 "      ifnull(DimDesc,'') as DimDesc " & _
                 "From dimension Order by dimcode "
        dtTable = bp.GetSQLQuery(strSQL, CStr(Session("dbName")))

        ' Only the exact names "Dimension 1" to "Dimension 5" are picked up, and other rows are
        ' ignored. If a name appears twice, the later row in dimcode order wins. If a dimension
        ' has no row, its flag stays "" and its column is hidden below.
        For Each row In dtTable.Rows
            If row("dimName") = "Dimension 1" Then
                ' The flag is stored as a String and later compared with "1", so only an active
                ' value of 1 shows the column; 0 or any other value hides it.
                dim1 = row("dimActive")
                dim1Desc = row("DimDesc")
            ElseIf row("dimName") = "Dimension 2" Then
                dim2 = row("dimActive")
                dim2Desc = row("DimDesc")
            ElseIf row("dimName") = "Dimension 3" Then
                dim3 = row("dimActive")
                dim3Desc = row("DimDesc")
            ElseIf row("dimName") = "Dimension 4" Then
                dim4 = row("dimActive")
                dim4Desc = row("DimDesc")
            ElseIf row("dimName") = "Dimension 5" Then
                dim5 = row("dimActive")
                dim5Desc = row("DimDesc")
            End If
        Next

        ' Position of the current cell, used as the index into gv.Columns. This assumes the row
        ' has exactly one cell per grid column, in the same order.
        Dim cellColumnsCount As Integer = 0
        ' The loop variable is typed DataControlFieldCell, so every cell in the row must be of
        ' that type or the implicit cast fails at run time.
        For Each gvCell As DataControlFieldCell In gvRow.Cells
            Select Case gvCell.Text
                Case "Dimension 1"
                    If dim1 = "1" Then
                        gvCell.Text = dim1Desc
                    Else
                        gv.Columns(cellColumnsCount).Visible = False
                    End If
                Case "Dimension 2"
                    If dim2 = "1" Then
                        gvCell.Text = dim2Desc
                    Else
                        gv.Columns(cellColumnsCount).Visible = False
                    End If

                Case "Dimension 3"
                    If dim3 = "1" Then
                        gvCell.Text = dim3Desc
                    Else
                        gv.Columns(cellColumnsCount).Visible = False
                    End If

                Case "Dimension 4"
                    If dim4 = "1" Then
                        gvCell.Text = dim4Desc
                    Else
                        gv.Columns(cellColumnsCount).Visible = False
                    End If

                Case "Dimension 5"
                    If dim5 = "1" Then
                        gvCell.Text = dim5Desc
                    Else
                        gv.Columns(cellColumnsCount).Visible = False
                    End If
            End Select

            ' Incremented for every cell, matched or not, so the index stays lined up with the
            ' grid's column order.
            cellColumnsCount += 1
        Next
    End Sub

    ''' <summary>
    ''' Sort direction kept in ViewState so it survives postbacks; reads "ASC" until a value has
    ''' been stored.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, _
                       Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    ''' <summary>
    ''' Passes the clicked column's sort expression to PopulateItems, which re-queries the lines and
    ''' applies the toggled direction.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        PopulateItems(e.SortExpression)
    End Sub




    ''' <summary>
    ''' With no sortExpression the rows are bound in query order. With one, they are sorted through
    ''' a DataView after the query, and the stored direction is flipped first.
    ''' </summary>
    Sub PopulateItems(Optional ByVal sortExpression As String = Nothing)
        Dim strSQL As String = ""
        Dim dtTable As DataTable = New DataTable
        Dim selColumn As String = ""
        Dim bp As New BasePage

        ' Each user-defined field of the line table becomes "ifnull(U_x,'') as U_x," with a
        ' trailing comma so it can be spliced straight after "p.serNo, ". For alias IDs A and B
        ' this gives "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,". With no custom fields the
        ' string stays empty and the select list runs straight from serNo to itemcd.
        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableNameLine)
        For Each row In dtUDF.Rows
            If Trim(selColumn) = "" Then
                selColumn = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            Else
                selColumn = selColumn & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            End If
        Next


        ' For "Service" lines the item code is looked up as an account code in OACT to get the
        ' name, and UgpEntry and itmsgrpcod are fixed at '-1' and 0. There is no join to Item, so
        ' lines without an Item row still appear.
        If cboDocType.SelectedValue = "Service" Then
            ' A blank transaction number means draft lines: no transno, no line status, limited to
            ' the session's branch and user. Otherwise all lines of that transno are returned,
            ' whatever the branch or user.
            If Trim(txtTransNo.Text) = "" Then
                strSQL = "select p.serNo, " & selColumn & _
                         "       p.itemcd, " & _
                         "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openQty, p.qty) AS openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         "       '-1' as UgpEntry, " & _
                         "       0 as itmsgrpcod, " & _
                         "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.vatinc,'') as vatinc, " & _
                         "       ifnull(p.discount,0) as discount, " & _
                         "       ifnull(p.discountamount,0) as discountamount, " & _
                         "       p.inventoryUoM, " & _
                         "       p.ItemsPerUnit, " & _
                         "       p.taxCode, " & _
                         "       format(ifnull(p.taxAmount, 0), 2) as taxAmount, " & _
                         "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/ " & _
                         "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                         "       p.lineCurrency, " & _
                         "       p.currencyCode, " & _
                         "       p.wrhse, " & _
                         "       p.polID, " & _
                         "       ifnull(ocrCode,'') as ocrCode, " & _
                         "       ifnull(ocrCode2, '') as ocrCode2, " & _
                         "       ifnull(ocrCode3,'') as ocrCode3, " & _
                         "       ifnull(ocrCode4,'') as ocrCode4, " & _
                         "       ifnull(ocrCode5,'') as ocrCode5, " & _
                         "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                         "From purchaseorderl p " & _
                         "where p.transno=''        and p.lnstatus=''        and p.brcode=@brcode       and p.usercd=@usercd        /*and (" & _
                         "                 (ifnull(p.bomID,'0') = 0) " & _
                         "                 or " & _
                         "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "            )*/ "

            Else
                ' Saved-transaction version of the service query. Its columns are the same as the
                ' draft query's, and only the filter differs.
                strSQL = "select p.serNo, " & selColumn & _
                         "       p.itemcd, " & _
                         "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openQty, p.qty) AS openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         "       '-1' as UgpEntry, " & _
                         "       0 as itmsgrpcod, " & _
                         "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.vatinc,'') as vatinc, " & _
                         "       ifnull(p.discount,0) as discount, " & _
                         "       ifnull(p.discountamount,0) as discountamount, " & _
                         "       p.inventoryUoM, " & _
                         "       p.ItemsPerUnit, " & _
                         "       p.taxCode, " & _
                         "       format(ifnull(p.taxAmount, 0), 2) as taxAmount, " & _
                         "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/ " & _
                         "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                         "       p.lineCurrency, " & _
                         "       p.currencyCode, " & _
                         "       p.wrhse, " & _
                         "       p.polID, " & _
                         "       ifnull(ocrCode,'') as ocrCode, " & _
                         "       ifnull(ocrCode2, '') as ocrCode2, " & _
                         "       ifnull(ocrCode3,'') as ocrCode3, " & _
                         "       ifnull(ocrCode4,'') as ocrCode4, " & _
                         "       ifnull(ocrCode5,'') as ocrCode5, " & _
                         "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                         "From purchaseorderl p " & _
                         "where p.transno=@transno " & _
                         "       /*and (" & _
                         "                 (ifnull(p.bomID,'0') = 0) " & _
                         "                 or " & _
                         "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "            )*/ "

            End If

        Else

            If Trim(txtTransNo.Text) = "" Then
                ' Non-service draft lines. The inner join to Item drops any line whose item code
                ' has no Item row, and it supplies UgpEntry and itmsgrpcod with defaults of '-1'
                ' and 0.
                strSQL = "select ifnull(p.serNo,'') as serNo, " & selColumn & _
                         "       p.itemcd, " & _
                         "       p.itemnm as name, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openqty, p.qty) AS openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                         "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                         "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.discount,0) as discount, " & _
                         "       ifnull(p.discountamount,0) as discountamount, " & _
                         "       ifnull(p.vatinc,'') as vatinc, " & _
                         "       ifnull(p.inventoryUoM,'') as inventoryUoM, " & _
                         "       ifnull(p.ItemsPerUnit,'') as ItemsPerUnit, " & _
                         "       ifnull(p.taxCode,'') as taxCode, " & _
                         "       format(ifnull(p.taxAmount, 0), 2) as taxAmount, " & _
                         "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/ " & _
                         "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                         "       ifnull(p.lineCurrency,'') as lineCurrency, " & _
                         "       ifnull(p.currencyCode,'') as currencyCode, " & _
                         "       ifnull(p.wrhse,'') as wrhse, " & _
                         "       p.polID, " & _
                         "       ifnull(ocrCode,'') as ocrCode, " & _
                         "       ifnull(ocrCode2,'') as ocrCode2, " & _
                         "       ifnull(ocrCode3,'') as ocrCode3, " & _
                         "       ifnull(ocrCode4,'') as ocrCode4, " & _
                         "       ifnull(ocrCode5,'') as ocrCode5, " & _
                         "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                         "From purchaseorderl p " & _
                         "inner Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno=''        and p.lnstatus=''        and p.brcode=@brcode       and p.usercd=@usercd        /*and (" & _
                         "                 (ifnull(p.bomID,'0') = 0) " & _
                         "                 or " & _
                         "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "            )*/ "
            Else
                ' Non-service lines of a saved transaction, returned oldest first by dtAdded; the
                ' inner join to Item applies here too.
                strSQL = "select ifnull(p.serNo,'') as serNo, " & selColumn & _
                         "       p.itemcd, " & _
                         "       p.itemnm as name, " & _
                         "       p.itemnm, " & _
                         "       p.qty, " & _
                         "       IFNULL(p.openQty, p.qty) as openqty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _
                         "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                         "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                         "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.discount,0) as discount, " & _
                         "       ifnull(p.discountamount,0) as discountamount, " & _
                         "       ifnull(p.vatinc,'') as vatinc, " & _
                         "       ifnull(p.inventoryUoM,'') as inventoryUoM, " & _
                         "       ifnull(p.ItemsPerUnit,'') as ItemsPerUnit, " & _
                         "       ifnull(p.taxCode,'') as taxCode, " & _
                         "       format(ifnull(p.taxAmount, 0), 2) as taxAmount, " & _
                         "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/ " & _
                         "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                         "       ifnull(p.lineCurrency,'') as lineCurrency, " & _
                         "       ifnull(p.currencyCode,'') as currencyCode, " & _
                         "       ifnull(p.wrhse,'') as wrhse, " & _
                         "       p.polID, " & _
                         "       ifnull(ocrCode,'') as ocrCode, " & _
                         "       ifnull(ocrCode2,'') as ocrCode2, " & _
                         "       ifnull(ocrCode3,'') as ocrCode3, " & _
                         "       ifnull(ocrCode4,'') as ocrCode4, " & _
                         "       ifnull(ocrCode5,'') as ocrCode5, " & _
                         "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " & _
                         "From purchaseorderl p " & _
                         "inner Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno=@transno " & _
                         "       /*and (" & _
                         "                 (ifnull(p.bomID,'0') = 0) " & _
                         "                 or " & _
                         "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "            )*/ " & _
                         "Order by p.dtAdded "
            End If
        End If
        ' All three parameters are bound whichever query was chosen, so each query finds the ones
        ' it references; transno is trimmed to match the blank test above.
        db.AddParameter("brcode", Session("brcode"))
        db.AddParameter("usercd", Session("usercd"))
        db.AddParameter("transno", Trim(txtTransNo.Text))
        db.connection.Open()
        ' Only the first result table is used. Numeric columns such as uprice, taxAmount and
        ' lineTotal come back as text already formatted to two decimals by format().
        dtTable = db.GetDataSet(strSQL, CommandType.Text, ConnectionState.Open).Tables(0)

        If Not sortExpression Is Nothing Then
            Dim dv As DataView = dtTable.AsDataView()
            ' The direction is flipped before it is applied, so the first sort after the page
            ' loads is descending. For example, stored "ASC" becomes "DESC" and the view sorts by
            ' "itemcd DESC". It flips on every sort, even when a different column is clicked.
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression + " " + Me.SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dtTable
        End If

        gvList.DataBind()

        ' The warehouse and VAT-inclusive defaults come from the first returned line. The line's
        ' value must be an item in each drop-down list for SelectedValue to take it.
        If dtTable.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dtTable.Rows(0)("wrhse").ToString
            cboDefVatInc.SelectedValue = dtTable.Rows(0)("vatinc").ToString
        End If

        ' Column 16 and the add-item button appear only while editing draft lines, that is, when
        ' no transaction number is entered. Column numbers are positions in gvList's column list,
        ' so reordering columns in the markup changes what these lines affect.
        If Trim(txtTransNo.Text) = "" Then
            gvList.Columns(16).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(16).Visible = False
            btnAddItem.Visible = False
        End If

        ' The service layout shows column 3 and hides columns 4 to 8, 12, 15 and 19. Every other
        ' document type does the reverse, so each postback leaves these columns in a known state.
        If cboDocType.SelectedValue = "Service" Then
            gvList.Columns(3).Visible = True
            gvList.Columns(4).Visible = False
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False
            gvList.Columns(12).Visible = False
            gvList.Columns(15).Visible = False
            gvList.Columns(19).Visible = False

        Else
            gvList.Columns(3).Visible = False
            gvList.Columns(4).Visible = True
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = True
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = True
            gvList.Columns(12).Visible = True
            gvList.Columns(15).Visible = True
            gvList.Columns(19).Visible = True

        End If

        ' Second query over the same set of lines, drafts or one transaction, used only for
        ' totals. It uses a left join and does not depend on document type, so lines without an
        ' Item row are still counted. It also formats the exchange rate to six decimals and
        ' defaults vatinc to 'N'.
        Dim dtFG As DataTable = New DataTable

        If Trim(txtTransNo.Text) = "" Then
            strSQL = "select p.serNo, " & selColumn & _
                     "       p.itemcd, " & _
                     "       p.itemnm, " & _
                     "       p.qty, " & _
                     "       IFNULL(p.openQty, p.qty) as openQty, " & _
                     "       ifnull(p.UoMCode,'') as UoMCode, " & _
                     "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                     "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                     "       ifnull(p.bomID,'0') as bomID, " & _
                     "       ifnull(p.bomClass,'') as bomClass, " & _
                     "       ifnull(p.vatinc,'N') as vatinc, " & _
                     "       p.discount, " & _
                     "       p.inventoryUoM, " & _
                     "       p.ItemsPerUnit, " & _
                     "       p.taxCode, " & _
                     "       format(ifnull(p.taxAmount, 0), 2) as taxAmount, " & _
                     "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/ " & _
                     "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                     "       p.lineCurrency, " & _
                     "       p.currencyCode, " & _
                     "       p.wrhse " & _
                     "From purchaseorderl p " & _
                     "Left Join Item I on p.itemcd = I.itmcode " & _
                     "where p.transno=''        and p.lnstatus=''        and p.brcode=@brcode       and p.usercd=@usercd        /*and (" & _
                     "                 (ifnull(p.bomID,'0') = 0) " & _
                     "                 or " & _
                     "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " & _
                     "            )*/ " & _
                     "Order by p.dtAdded desc "
        Else
            strSQL = "select p.serNo, " & selColumn & _
                     "       p.itemcd, " & _
                     "       p.itemnm, " & _
                     "       p.qty, " & _
                     "       ifnull(p.openQty, p.qty) as openQty, " & _
                     "       ifnull(p.UoMCode,'') as UoMCode, " & _
                     "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                     "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                     "       ifnull(p.bomID,'0') as bomID, " & _
                     "       ifnull(p.bomClass,'') as bomClass, " & _
                     "       ifnull(p.vatinc,'N') as vatinc, " & _
                     "       p.discount, " & _
                     "       p.inventoryUoM, " & _
                     "       p.ItemsPerUnit, " & _
                     "       p.taxCode, " & _
                     "       format(ifnull(p.taxAmount, 0), 2) as taxAmount, " & _
                     "       /*format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,*/ " & _
                     "       format(ifnull(p.lineTotalLocal,0),2) as lineTotal, " & _
                     "       p.lineCurrency, " & _
                     "       p.currencyCode, " & _
                     "       p.wrhse, " & _
                     "       p.polID " & _
                     "From purchaseorderl p " & _
                     "Left Join Item I on p.itemcd = I.itmcode " & _
                     "where p.transno=@transno " & _
                     "       /*and (" & _
                     "                 (ifnull(p.bomID,'0') = 0) " & _
                     "                 or " & _
                     "                 (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " & _
                     "            )*/ " & _
                     "Order by p.dtAdded desc "
        End If
        ' Parameters are bound again in the same way for the totals query.
        db.AddParameter("brcode", Session("brcode"))
        db.AddParameter("usercd", Session("usercd"))
        db.AddParameter("transno", Trim(txtTransNo.Text))
        db.connection.Open()
        dtFG = db.GetDataSet(strSQL, CommandType.Text, ConnectionState.Open).Tables(0)

        ' Line totals are summed into docTotal and tax amounts into taxTotal. For example, a "Y"
        ' line of 1,120.00 with tax 120.00 adds 1,000.00. An "N" line of 500.00 with tax 60.00
        ' adds 500.00. That gives docTotal 1,500 and taxTotal 180.
        Dim docTotal As Double = 0
        Dim taxTotal As Double = 0

        For Each row In dtFG.Rows
            taxTotal = taxTotal + CDbl(row("taxAmount"))
            ' Overwritten on every row, so the box ends up with the exchange rate of the last row
            ' read, which is the earliest-added line because of the descending order. With no rows
            ' the box keeps its current text.
            txtExchangeRate.Text = FormatNumber(CDbl(row("exchangeRate")), 6)

            ' Only an exact "Y" marks a VAT-inclusive line, whose tax is taken out of the line
            ' total. Any other value adds the full line total.
            If row("vatinc") = "Y" Then
                docTotal = docTotal + (CDbl(row("lineTotal")) - CDbl(row("taxAmount")))
            Else
                docTotal = docTotal + CDbl(row("lineTotal"))
            End If
        Next

        ' The currency box copies whatever is selected in the currency list.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' The document type is locked once the grid query returned at least one line. That count
        ' comes from the first query, whose inner join can return fewer rows than the totals
        ' query.
        If dtTable.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        ' Written unformatted; ComputeTotalPaymentDue formats it to two decimals.
        txtTotalBeforeDiscount.Text = CStr(docTotal)

        ' Every currency branch writes the raw tax total; formatting happens in
        ' ComputeTotalPaymentDue.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = CStr(taxTotal)
        ElseIf cboCurrency.SelectedValue <> "PHP" Then
            txtTax.Text = CStr(taxTotal)
        Else
            txtTax.Text = CStr(taxTotal)
        End If

        ' Recalculates the amount due from the new totals and from the discount and freight the
        ' user entered.
        ComputeTotalPaymentDue()

    End Sub


    ''' <summary>
    ''' Normalises the four amount boxes to two-decimal text, with any non-numeric or empty entry
    ''' replaced by "0.00", then computes the total due from them. It reads the boxes rather than
    ''' the line data, so it can also run alone after the user edits discount or freight.
    ''' </summary>
    Sub ComputeTotalPaymentDue()
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            ' FormatNumber adds group separators, for example 1500 becomes "1,500.00". IsNumeric
            ' and CDbl accept that form on later calls, so formatting the same box again gives the
            ' same text.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtTax.Text) Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)
        Else
            txtTax.Text = "0.00"
        End If

        ' Total due is before-discount plus freight plus tax minus discount. For example, 1,500.00
        ' + 50.00 + 180.00 - 30.00 = 1,700.00. A discount larger than the rest gives a negative
        ' amount.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)

    End Sub

End Class
