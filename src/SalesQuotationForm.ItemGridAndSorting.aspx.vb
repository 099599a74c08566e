' Loads the sales quotation's line items into the gvList grid, relabels or hides dimension
' columns, and handles grid sorting. PopulateItems picks one of four MySQL queries: Service or
' item document type, crossed with draft lines (no transaction number) or saved lines of the
' entered transaction. It binds the result and switches grid columns by fixed index. A second
' query over the same lines then fills the tax, exchange-rate and total text boxes before
' ComputeTotalPaymentDue runs. OnSorting re-runs PopulateItems with a sort expression, and
' SortDirection keeps the current direction in ViewState between postbacks.
Imports QCore
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports Newtonsoft.Json
Imports System.Web.UI
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Web
Imports MySql.Data.MySqlClient

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads every row of the dimension table, then walks the cells of gvRow. A cell whose text is
    ''' exactly "Dimension 1" to "Dimension 5" gets that dimension's description when its active
    ''' flag is "1"; otherwise the column at the same position in gv is hidden. The dimension table
    ''' is queried again on every call.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As New DataTable
        Dim gl As New BasePage

        Dim sql As String = ""
        ' These flags stay as empty strings when the table has no row for a dimension, and empty
        ' is not "1", so that dimension's column ends up hidden.
        Dim dim1Active As String = ""
        Dim dim2Active As String = ""
        Dim dim3Active As String = ""
        Dim dim4Active As String = ""
        Dim dim5Active As String = ""
        Dim dim1Des As String = ""
        Dim dim2Des As String = ""
        Dim dim3Des As String = ""
        Dim dim4Des As String = ""
        Dim dim5Des As String = ""


        ' ifnull turns a null active flag into 0, which hides the column, and a null description
        ' into an empty caption.
        sql = "Select dimName, " &
                "      ifnull(dimActive,0) as dimActive, " &
                "      ifnull(DimDesc,'') as DimDesc " &
              "From dimension Order by dimcode "
        dt = gl.GetSQLQuery(sql, Session("dbName"))

        For Each r In dt.Rows
            ' Rows with any other dimName are ignored. If two rows share a name, the later one in
            ' dimcode order overwrites the earlier values.
            Select Case r("dimName")
                Case "Dimension 1"
                    dim1Active = r("dimActive")
                    dim1Des = r("DimDesc")
                Case "Dimension 2"
                    dim2Active = r("dimActive")
                    dim2Des = r("DimDesc")
                Case "Dimension 3"
                    dim3Active = r("dimActive")
                    dim3Des = r("DimDesc")
                Case "Dimension 4"
                    dim4Active = r("dimActive")
                    dim4Des = r("DimDesc")
                Case "Dimension 5"
                    dim5Active = r("dimActive")
                    dim5Des = r("DimDesc")
            End Select
        Next

        Dim i As Integer = 0
        ' i is the cell's position, and it is used as an index into gv.Columns. This only works
        ' while each cell of gvRow lines up one-to-one with a grid column; otherwise the wrong
        ' column is hidden.
        For Each c As DataControlFieldCell In gvRow.Cells
            Select Case c.Text
                Case "Dimension 1"
                    ' Only a flag whose text is exactly "1" keeps the column. Any other value,
                    ' including 0 or empty, hides it.
                    If dim1Active = "1" Then
                        c.Text = dim1Des
                    Else
                        ' This hides the whole grid column, so the matching cells of every data
                        ' row disappear as well, not just this caption.
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 2"
                    If dim2Active = "1" Then
                        c.Text = dim2Des
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 3"
                    If dim3Active = "1" Then
                        c.Text = dim3Des
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 4"
                    If dim4Active = "1" Then
                        c.Text = dim4Des
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 5"
                    If dim5Active = "1" Then
                        c.Text = dim5Des
                    Else
                        gv.Columns(i).Visible = False
                    End If

            End Select
            ' i advances for every cell, matched or not, so the index stays aligned with the
            ' column positions.
            i = i + 1
        Next
    End Sub

    ''' <summary>
    ''' The sort direction persists in ViewState across postbacks of this page. It reads as "ASC"
    ''' until a value has been stored.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            ' When nothing has been stored yet the getter returns "ASC", so the first toggle in
            ' PopulateItems makes the first sort descending.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' Passes the clicked column's SortExpression to PopulateItems, which flips the stored
    ''' direction on every call. Example: the first click sorts DESC, the second ASC, and a click on
    ''' a different column still just flips whatever was stored last.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        PopulateItems(e.SortExpression)
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing; otherwise it escapes the value's text with
    ''' MySqlHelper.EscapeString. The result is only meant to be placed between single quotes in the
    ''' concatenated SQL below.
    ''' </summary>
    Private Shared Function EscapeSqlValue(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value.ToString())
    End Function

    ''' <summary>
    ''' Rebuilds the grid from salesquotationl. With no sortExpression it keeps the SQL order by
    ''' sqlID; with one it applies an in-memory sort. It then shows or hides columns and the add
    ''' button, and recomputes the tax and totals from a second query.
    ''' </summary>
    Public Sub PopulateItems(Optional ByVal sortExpression As String = Nothing)
        Dim dt As New DataTable
        Dim gl As New BasePage
        Dim sql As String = ""
        ' Collects one aliased select item per custom field defined for the line table. Each item
        ' ends with a comma because it is spliced between other columns.
        Dim columnx As String = ""

        ' Example: aliases A and B give "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,". With no
        ' custom fields columnx stays empty and the queries still parse.
        Dim dtCus As New DataTable
        dtCus = CustomFields(g_TableNameLine)
        For Each r In dtCus.Rows
            ' Both branches append the same fragment; the first one merely starts from an empty
            ' string.
            If Trim(columnx) = "" Then
                columnx = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                columnx = columnx & "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next

        ' For Service documents the name comes from OACT by matching itemcd to acctCode. There is
        ' no join to Item, so UgpEntry is fixed at '-1' and itmsgrpcod at 0.
        If cboDocType.SelectedValue = "Service" Then
            ' With no transaction number, the grid shows draft lines only. These are lines with an
            ' empty transno and lnstatus that belong to the session's branch and user.
            If Trim(txtTransNo.Text) = "" Then
                sql = "select p.serNo, " &
                      "       p.itemcd, " &
                      "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " &
                      "       p.itemnm, " &
                      "       p.qty, " &
                      "       p.qty as openQty, " &
                      "       ifnull(p.UoMCode,'') as UoMCode, " &
                      "       '-1' as UgpEntry, " &
                      "       0 as itmsgrpcod, " &
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " &
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                      "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                      "       ifnull(p.bomClass,'') as bomClass, " &
                      columnx &
                      "       ifnull(p.vatinc,'N') as vatinc, " &
                      "       ifnull(p.discount,0) as discount, " &
                      "       ifnull(p.discountamount,0) as discountamount, " &
                      "       p.inventoryUoM, " &
                      "       p.ItemsPerUnit, " &
                      "       p.taxCode, " &
                      "       IFNULL(ROUND(p.taxAmount, 2), 0) AS taxAmount, " &
                      "       IFNULL(p.taxAmount, 0) AS taxAmount1, " &
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                      "       p.lineCurrency, " &
                      "       p.currencyCode, " &
                      "       p.wrhse, " &
                      "       p.sqlid, " &
                      "       ifnull(ocrCode,'') as ocrCode, " &
                      "       ifnull(ocrCode2, '') as ocrCode2, " &
                      "       ifnull(ocrCode3,'') as ocrCode3, " &
                      "       ifnull(ocrCode4,'') as ocrCode4, " &
                      "       ifnull(ocrCode5,'') as ocrCode5, " &
                      "       ifnull(isFreeItem,'N') as isFreeItem, " &
                      "       ifnull(p.WarrntTmpl,'') as WarrntTmpl From salesquotationl p " &
                      "where p.transno='' " &
                      "       and p.lnstatus='' " &
                      "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" &
                      "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " &
                      "       /*and ( " &
                      "                (ifnull(p.bomID,'0') = 0) " &
                      "                or " &
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                      "           )*/ " &
                      "Order by p.sqlID "
            Else
                ' Saved lines are selected by transaction number alone, with no branch or user
                ' filter. openQty falls back to qty when it is null.
                sql = "select p.serNo, " &
                      "       p.itemcd, " &
                      "       ifnull((select acctName from OACT where acctCode=p.itemcd),'') as name, " &
                      "       p.itemnm, " &
                      "       p.qty, " &
                      "       ifnull(p.openQty,p.qty) as openQty, " &
                      "       ifnull(p.UoMCode,'') as UoMCode, " &
                      "       '-1' as UgpEntry, " &
                      "       0 as itmsgrpcod, " &
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " &
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                      "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                      "       ifnull(p.bomClass,'') as bomClass, " &
                      "       ifnull(p.vatinc,'N') as vatinc, " &
                      "       ifnull(p.discount,0) as discount, " &
                      columnx &
                      "       ifnull(p.discountamount,0) as discountamount, " &
                      "       p.inventoryUoM, " &
                      "       p.ItemsPerUnit, " &
                      "       p.taxCode, " &
                      "       IFNULL(ROUND(p.taxAmount, 2), 0) AS taxAmount, " &
                      "       IFNULL(p.taxAmount, 0) AS taxAmount1, " &
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                      "       p.lineCurrency, " &
                      "       p.currencyCode, " &
                      "       p.wrhse, " &
                      "       p.sqlid, " &
                      "       ifnull(ocrCode,'') as ocrCode, " &
                      "       ifnull(ocrCode2, '') as ocrCode2, " &
                      "       ifnull(ocrCode3,'') as ocrCode3, " &
                      "       ifnull(ocrCode4,'') as ocrCode4, " &
                      "       ifnull(ocrCode5,'') as ocrCode5, " &
                      "       ifnull(isFreeItem,'N') as isFreeItem, " &
                      "       ifnull(p.WarrntTmpl,'') as WarrntTmpl From salesquotationl p " &
                      "where p.transno='" & EscapeSqlValue(Trim(txtTransNo.Text)) & "' " &
                      "       /*and ( " &
                      "                (ifnull(p.bomID,'0') = 0) " &
                      "                or " &
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                      "           )*/ " &
                      "Order by p.sqlID  "
            End If

        Else
            If Trim(txtTransNo.Text) = "" Then
                ' Item documents left-join Item, so lines with no matching item code still appear,
                ' with UgpEntry '-1' and itmsgrpcod 0. Here the name is just itemnm.
                sql = "select ifnull(p.serNo,'') as serNo, " &
                      "       p.itemcd, " &
                      "       p.itemnm as name, " &
                      "       p.itemnm, " &
                      "       p.qty, " &
                      "       p.qty as openqty, " &
                      "       ifnull(p.UoMCode,'') as UoMCode, " &
                      "       ifnull(i.UgpEntry,'-1') as UgpEntry, " &
                      "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " &
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " &
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                      "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                      "       ifnull(p.bomClass,'') as bomClass, " &
                      columnx &
                      "       ifnull(p.discount,0) as discount, " &
                      "       ifnull(p.discountamount,0) as discountamount, " &
                      "       ifnull(p.vatinc,'N') as vatinc, " &
                      "       ifnull(p.inventoryUoM,'') as inventoryUoM, " &
                      "       ifnull(p.ItemsPerUnit,'') as ItemsPerUnit, " &
                      "       ifnull(p.taxCode,'') as taxCode, " &
                      "       IFNULL(ROUND(p.taxAmount, 2), 0) AS taxAmount, " &
                      "       IFNULL(p.taxAmount, 0) AS taxAmount1, " &
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                      "       ifnull(p.lineCurrency,'') as lineCurrency, " &
                      "       ifnull(p.currencyCode,'') as currencyCode, " &
                      "       ifnull(p.wrhse,'') as wrhse, " &
                      "       p.sqlid, " &
                      "       ifnull(ocrCode,'') as ocrCode, " &
                      "       ifnull(ocrCode2,'') as ocrCode2, " &
                      "       ifnull(ocrCode3,'') as ocrCode3, " &
                      "       ifnull(ocrCode4,'') as ocrCode4, " &
                      "       ifnull(ocrCode5,'') as ocrCode5, " &
                      "       ifnull(isFreeItem,'N') as isFreeItem, " &
                      "       ifnull(p.WarrntTmpl,'') as WarrntTmpl From salesquotationl p " &
                      "Left Join Item I " &
                      "on p.itemcd = I.itmcode " &
                      "where p.transno='' " &
                      "       and p.lnstatus='' " &
                      "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" &
                      "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " &
                      "       /*and ( " &
                      "                (ifnull(p.bomID,'0') = 0) " &
                      "                or " &
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                      "           )*/ " &
                      "Order by p.sqlID  "
            Else
                ' This is the same item query for a saved transaction, selected by transno alone.
                ' openQty falls back to qty when it is null.
                sql = "select ifnull(p.serNo,'') as serNo, " &
                      "       p.itemcd, " &
                      "       p.itemnm as name, " &
                      "       p.itemnm, " &
                      "       p.qty, " &
                      "       ifnull(p.openQty,p.qty) as openQty, " &
                      "       ifnull(p.UoMCode,'') as UoMCode, " &
                      "       ifnull(i.UgpEntry,'-1') as UgpEntry, " &
                      "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " &
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " &
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                      "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                      "       ifnull(p.bomClass,'') as bomClass, " &
                      columnx &
                      "       ifnull(p.discount,0) as discount, " &
                      "       ifnull(p.discountamount,0) as discountamount, " &
                      "       ifnull(p.vatinc,'N') as vatinc, " &
                      "       ifnull(p.inventoryUoM,'') as inventoryUoM, " &
                      "       ifnull(p.ItemsPerUnit,'') as ItemsPerUnit, " &
                      "       ifnull(p.taxCode,'') as taxCode, " &
                      "       IFNULL(ROUND(p.taxAmount, 2), 0) AS taxAmount, " &
                      "       IFNULL(p.taxAmount, 0) AS taxAmount1, " &
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                      "       ifnull(p.lineCurrency,'') as lineCurrency, " &
                      "       ifnull(p.currencyCode,'') as currencyCode, " &
                      "       ifnull(p.wrhse,'') as wrhse, " &
                      "       p.sqlid, " &
                      "       ifnull(ocrCode,'') as ocrCode, " &
                      "       ifnull(ocrCode2,'') as ocrCode2, " &
                      "       ifnull(ocrCode3,'') as ocrCode3, " &
                      "       ifnull(ocrCode4,'') as ocrCode4, " &
                      "       ifnull(ocrCode5,'') as ocrCode5, " &
                      "       ifnull(isFreeItem,'N') as isFreeItem, " &
                      "       ifnull(p.WarrntTmpl,'') as WarrntTmpl From salesquotationl p " &
                      "Left Join Item I " &
                      "on p.itemcd = I.itmcode " &
                      "where p.transno='" & EscapeSqlValue(Trim(txtTransNo.Text)) & "' " &
                      "       /*and ( " &
                      "                (ifnull(p.bomID,'0') = 0) " &
                      "                or " &
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                      "           )*/ " &
                      "Order by p.sqlID  "
            End If

        End If

        ' Sorting is done in memory on the DataView, not in SQL. The sort expression therefore has
        ' to name a column in this result, or assigning DefaultView.Sort raises an exception.
        dt = gl.GetSQLQuery(sql, Session("dbName"))
        If Not String.IsNullOrEmpty(sortExpression) Then
            ' The direction is flipped before it is applied, so each sorted call reverses the
            ' previous order.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dt.DefaultView.Sort = sortExpression & " " & SortDirection
        End If
        ' The grid binds to DefaultView rather than the table so that the view's Sort takes
        ' effect.
        gvList.DataSource = dt.DefaultView
        gvList.DataBind()
        ' The warehouse and VAT-inclusive dropdowns take their values from the first row in the
        ' displayed order. That order can change after a sort.
        If dt.Rows.Count > 0 Then
            cboWarehouse.SelectedValue = dt.Rows(0).Item("wrhse").ToString
            cboDefVatInc.SelectedValue = dt.Rows(0).Item("vatinc").ToString
        End If

        ' Column 16 and the add-item button are available only while editing draft lines. All
        ' column references here are by index, so reordering the grid markup changes which columns
        ' are affected.
        If Trim(txtTransNo.Text) = "" Then
            gvList.Columns(16).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(16).Visible = False
            btnAddItem.Visible = False
        End If

        ' The Service and item layouts switch complementary column sets by index. Column 13 is
        ' hidden in both layouts.
        If cboDocType.SelectedValue = "Service" Then
            gvList.Columns(3).Visible = True
            gvList.Columns(4).Visible = False
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False
            gvList.Columns(12).Visible = False
            gvList.Columns(13).Visible = False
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
            gvList.Columns(13).Visible = False
            gvList.Columns(15).Visible = True
            gvList.Columns(19).Visible = True
        End If

        ' A second query over the same lines feeds the totals. It orders by dtAdded and formats
        ' exchangeRate to 6 decimals instead of 2, so the rate copied into txtExchangeRate keeps
        ' its precision.
        Dim dtTaxBased As New DataTable
        If Trim(txtTransNo.Text) = "" Then
            sql = "select p.serNo, " &
                  "       p.itemcd, " &
                  "       p.itemnm, " &
                  "       p.qty, " &
                  "       p.qty as openQty, " &
                  "       ifnull(p.UoMCode,'') as UoMCode, " &
                  "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                  "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                  "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                  "       ifnull(p.bomClass,'') as bomClass, " &
                  "       ifnull(p.vatinc,'N') as vatinc, " &
                  "       p.discount, " &
                  columnx &
                  "       p.discountamount, " &
                  "       p.inventoryUoM, " &
                  "       p.ItemsPerUnit, " &
                  "       p.taxCode, " &
                  "       IFNULL(ROUND(p.taxAmount, 2), 0) AS taxAmount, " &
                  "       IFNULL(p.taxAmount, 0) AS taxAmount1, " &
                  "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                  "       ifnull(p.lineCurrency,'PHP') as lineCurrency, " &
                  "       ifnull(p.currencyCode,'') as currencyCode, " &
                  "       ifnull(p.wrhse,'') as wrhse, " &
                  "       p.sqlid From salesquotationl p " &
                  "Left Join Item I " &
                  "on p.itemcd = I.itmcode " &
                  "where p.transno='' " &
                  "       and p.lnstatus='' " &
                  "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" &
                  "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " &
                  "       /*and ( " &
                  "                (ifnull(p.bomID,'0') = 0) " &
                  "                or " &
                  "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                  "           )*/ " &
                  "Order by p.dtAdded "

        Else
            ' For saved transactions, openQty here falls back to 0, whereas the grid query falls
            ' back to qty. It is not used in the totals below.
            sql = "select p.serNo, " &
                  "       p.itemcd, " &
                  "       p.itemnm, " &
                  "       p.qty, " &
                  "       ifnull(p.openQty,0) as openQty, " &
                  "       ifnull(p.UoMCode,'') as UoMCode, " &
                  "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                  "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                  "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                  "       ifnull(p.bomClass,'') as bomClass, " &
                  "       ifnull(p.vatinc,'N') as vatinc, " &
                  "       p.discount, " &
                  columnx &
                  "       p.discountamount, " &
                  "       p.inventoryUoM, " &
                  "       p.ItemsPerUnit, " &
                  "       p.taxCode, " &
                  "       IFNULL(ROUND(p.taxAmount, 2), 0) AS taxAmount, " &
                  "       IFNULL(p.taxAmount, 0) AS taxAmount1, " &
                  "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                  "       ifnull(p.lineCurrency,'PHP') as lineCurrency, " &
                  "       ifnull(p.currencyCode,'') as currencyCode, " &
                  "       ifnull(p.wrhse,'') as wrhse, " &
                  "       p.sqlid From salesquotationl p " &
                  "Left Join Item I " &
                  "on p.itemcd = I.itmcode " &
                  "where p.transno='" & EscapeSqlValue(Trim(txtTransNo.Text)) & "' " &
                  "       /*and ( " &
                  "                (ifnull(p.bomID,'0') = 0) " &
                  "                or " &
                  "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                  "           )*/ " &
                  "Order by p.dtAdded "
        End If

        dtTaxBased = gl.GetSQLQuery(sql, Session("dbName"))

        If dtTaxBased.Rows.Count > 0 Then
            ' The tax rate is taken from the first line's tax code only. Session("taxrate")
            ' becomes the rate text, or 0 when the code is not in taxgroup, and is left untouched
            ' when there are no lines.
            sql = "select rate from taxgroup where code='" & EscapeSqlValue(dtTaxBased.Rows(0).Item("taxcode")) & "'"
            dt = gl.GetSQLQuery(sql, Session("dbName"))
            If dt.Rows.Count > 0 Then
                Session("taxrate") = dt.Rows(0).Item("rate").ToString
            Else
                Session("taxrate") = 0
            End If
        End If
        Dim totalBeforeDiscount As Double = 0
        Dim totaltax As Double = 0
        Dim taxholder As Double = 0

        ' taxAmount is rounded to 2 decimals per line, while taxAmount1 is left unrounded.
        ' Example: line taxes 1.234 and 2.234 give totaltax 3.46 and taxholder 3.468.
        For Each po In dtTaxBased.Rows
            totaltax = totaltax + CDbl(po("taxAmount"))
            taxholder = taxholder + CDbl(po("taxAmount1"))
            ' This is overwritten on every row, so the last line by dtAdded decides the displayed
            ' exchange rate.
            txtExchangeRate.Text = FormatNumber(CDbl(po("exchangeRate")), 6)
            ' lineTotal is added whatever the vatinc flag is; both branches do the same thing.
            If po("vatinc") = "N" Then
                totalBeforeDiscount = totalBeforeDiscount + CDbl(po("lineTotal"))
            Else
                totalBeforeDiscount = totalBeforeDiscount + CDbl(po("lineTotal"))
            End If
            txtExchangeRate.Text = FormatNumber(CDbl(po("exchangeRate")), 6)
        Next

        ' The document currency text box mirrors the currency dropdown.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' Once any line exists, the document type and copy-from are locked. This keeps the
        ' type-specific query and columns consistent with the stored lines.
        If dtTaxBased.Rows.Count > 0 Then
            cboDocType.Enabled = False
            btnCopyFrom.Enabled = False
        End If


        txtTotalBeforeDiscount.Text = totalBeforeDiscount
        ' Tax is multiplied by the exchange rate only for a non-empty currency other than PHP.
        ' Example: totaltax 3.46 at rate 56.5 shows 195.49.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = totaltax
        ElseIf cboCurrency.SelectedValue <> "PHP" Then
            txtTax.Text = totaltax * CDbl(txtExchangeRate.Text)
        Else
            txtTax.Text = totaltax
        End If

        ' The unrounded tax sum is subtracted from the summed line totals, not the rounded one,
        ' and no exchange rate is applied. Example: totals of 1000.00 and taxholder 3.468 give
        ' 996.532.
        txtTotalBeforeDiscount.Text = CDbl(txtTotalBeforeDiscount.Text) - taxholder

        ' Runs last, after txtTax, txtTotalBeforeDiscount, txtExchangeRate and txtDocCurrency have
        ' been filled.
        ComputeTotalPaymentDue()

    End Sub
End Class
