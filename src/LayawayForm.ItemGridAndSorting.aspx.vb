' Loads the layaway's invoice lines into the item grid, adjusts the grid's columns, and fills the
' footer totals. ShowAndHideDimension reads the dimension table and, for each cell of a given row
' whose text is "Dimension 1" to "Dimension 5", either puts in that dimension's description or
' hides the matching grid column. PopulateItems builds one of four line queries from the document
' type and whether Session("transNo") is empty, binds the result to gvList, and optionally sorts
' it through OnSorting and the view-state SortDirection. It then runs a second query to total line
' amounts and taxes into the footer text boxes, and calls ComputeTotalPaymentDue last.
Imports QCore

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Data
Imports System.Net.Mail
Imports clsCore
Imports MySql.Data.MySqlClient

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Cell position is used as the column index, so it only lines up when gvRow has one cell per
    ''' column of gv, in the same order. Hiding a column affects every row of gv, not just gvRow.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim _tbl As New DataTable
        Dim _Base As New BasePage
        Dim _sql As String = ""
        Dim _dimActive1 As String = ""
        Dim _dimActive2 As String = ""
        Dim _dimActive3 As String = ""
        Dim _dimActive4 As String = ""
        Dim _dimActive5 As String = ""
        Dim _dimDesc1 As String = ""
        Dim _dimDesc2 As String = ""
        Dim _dimDesc3 As String = ""
        Dim _dimDesc4 As String = ""
        Dim _dimDesc5 As String = ""
        ' dimActive falls back to 0 when null, so a dimension with no active flag counts as
        ' inactive and its column is hidden.
        _sql = "Select dimName, " &
               "      ifnull(dimActive,0) as dimActive, " &
               "      ifnull(DimDesc,'') as DimDesc " &
               "From dimension " &
               "Order by dimcode "
        _tbl = _Base.GetSQLQuery(_sql, Session("dbName"))
        ' If the table holds two rows with the same dimName, the later one in dimcode order
        ' overwrites the earlier. If a dimension has no row, its flag stays "" and its column is
        ' hidden.
        For Each _invoiceRow In _tbl.Rows
            Dim _dimName = _invoiceRow("dimName")
            If _dimName = "Dimension 1" Then
                _dimActive1 = _invoiceRow("dimActive")
                _dimDesc1 = _invoiceRow("DimDesc")
            ElseIf _dimName = "Dimension 2" Then
                _dimActive2 = _invoiceRow("dimActive")
                _dimDesc2 = _invoiceRow("DimDesc")
            ElseIf _dimName = "Dimension 3" Then
                _dimActive3 = _invoiceRow("dimActive")
                _dimDesc3 = _invoiceRow("DimDesc")
            ElseIf _dimName = "Dimension 4" Then
                _dimActive4 = _invoiceRow("dimActive")
                _dimDesc4 = _invoiceRow("DimDesc")
            ElseIf _dimName = "Dimension 5" Then
                _dimActive5 = _invoiceRow("dimActive")
                _dimDesc5 = _invoiceRow("DimDesc")
            End If


        Next
        ' j counts every cell, matched or not, so it stays equal to the cell's position in the
        ' row.
        Dim j As Integer = 0
        For Each _cell As DataControlFieldCell In gvRow.Cells
            ' Only cells whose text exactly equals one of the five names are touched. After a cell
            ' is relabelled, its new text no longer matches, so calling this again on the same row
            ' changes nothing for that cell.
            Select Case _cell.Text
                Case "Dimension 1"
                    ' The flag is compared as text, so it must convert to exactly "1". For
                    ' example, a stored 1 shows the description, while 0, "" or 2 hide the column.
                    If _dimActive1 = "1" Then
                        _cell.Text = _dimDesc1
                    Else
                        gv.Columns(j).Visible = False
                    End If
                Case "Dimension 2"
                    If _dimActive2 = "1" Then
                        _cell.Text = _dimDesc2
                    Else
                        gv.Columns(j).Visible = False
                    End If
                Case "Dimension 3"
                    If _dimActive3 = "1" Then
                        _cell.Text = _dimDesc3
                    Else
                        gv.Columns(j).Visible = False
                    End If
                Case "Dimension 4"
                    If _dimActive4 = "1" Then
                        _cell.Text = _dimDesc4
                    Else
                        gv.Columns(j).Visible = False
                    End If
                Case "Dimension 5"
                    If _dimActive5 = "1" Then
                        _cell.Text = _dimDesc5
                    Else
                        gv.Columns(j).Visible = False
                    End If
            End Select
            j = j + 1
        Next
    End Sub

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks. Before the first sort it reads as "ASC".
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' The grid's sort expression goes straight to PopulateItems, which toggles the direction on
    ''' every call, even when a different column is clicked.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs)
        PopulateItems(e.SortExpression)
    End Sub

    ''' <summary>
    ''' With no sortExpression the grid keeps the query order (dtAdded, then invlID), and
    ''' SortDirection is left as it was.
    ''' </summary>
    Public Sub PopulateItems(Optional ByVal sortExpression As String = Nothing)
        Dim _tbl As New DataTable
        Dim _Base As New BasePage
        Dim _sql As String = ""
        Dim _addSql As String = ""
        Dim tblUDF As New DataTable
        ' Each custom-field row adds a column fragment with a trailing comma, so the whole string
        ' can be spliced in ahead of another column. For example, aliases A and B give
        ' "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,". With no custom fields, _addSql stays ""
        ' and nothing is added.
        tblUDF = CustomFields(Me.g_TableNameLine)
        For Each rowUDF In tblUDF.Rows
            If Trim(_addSql) = "" Then
                _addSql = "ifnull(U_" & rowUDF("aliasID") & ",'') as U_" & rowUDF("aliasID") & ","
            Else
                _addSql = _addSql & "ifnull(U_" & rowUDF("aliasID") & ",'') as U_" & rowUDF("aliasID") & ","
            End If
        Next
        ' Four query variants: Service or other document type, crossed with unsaved lines (transNo
        ' empty) or a saved transaction. The Service variants skip the Item join and return
        ' constants for UgpEntry ('-1') and itmsgrpcod (0).
        If Me.cboDocType.SelectedValue = "Service" Then
            ' Unsaved lines are rows with an empty transno and lnstatus that belong to the
            ' session's branch and user. Here openQty simply repeats qty. Appending "" turns a
            ' missing session value into an empty string before it is escaped.
            If Session("transNo") = "" Then
                _sql = "select p.serNo, " &
                       "       p.itemcd, " &
                       "       p.itemnm, " &
                       "       p.qty, " &
                       "       p.qty as openQty, " &
                       "       ifnull(p.UoMCode,'') as UoMCode, " &
                       "       '-1' as UgpEntry, " &
                       "       0 as itmsgrpcod, " &
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                       "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                       "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                       "       ifnull(p.bomClass,'') as bomClass, " &
                       "       ifnull(p.wTax,'N') as wTax, " &
                       "       ifnull(p.vatinc,'N') as vatinc, " &
                       "       ifnull(p.discount,0) as discount, " &
                       "       ifnull(p.discountamount,0) as discountamount, " &
                       "       p.inventoryUoM, " &
                       "       p.ItemsPerUnit, " & _addSql &
                       "       p.taxCode, " &
                       "       p.taxAmount, " &
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
                       " else p.lineTotalForeign end),0)),6) as lineTotal, " &
                       "       p.lineCurrency, " &
                       "       p.currencyCode, " &
                       "       p.wrhse, " &
                       "       p.invlID as id, " &
                       "       ifnull(ocrCode,'') as ocrCode, " &
                       "       ifnull(ocrCode2, '') as ocrCode2, " &
                       "       ifnull(ocrCode3,'') as ocrCode3, " &
                       "       ifnull(ocrCode4,'') as ocrCode4, " &
                       "       ifnull(ocrCode5,'') as ocrCode5, " &
                       "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " &
                       "From invoicel p " &
                       "where p.transno='' " &
                       "       and p.lnstatus='' " &
                       "       and p.brcode='" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" &
                       "       and p.usercd='" & MySqlHelper.EscapeString(Session("usercd") & "") & "' " &
                       "       /*and ( " &
                       "                (ifnull(p.bomID,'0') = 0) " &
                       "                or " &
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                       "           )*/ " &
                       "Order by p.dtAdded,p.invlID  "
            Else
                ' A saved transaction is selected by transno alone, and openQty comes from its own
                ' column instead of copying qty. lineTotal takes lineTotalLocal when lineCurrency
                ' is 'PHP' and lineTotalForeign otherwise, returned as text by MySQL FORMAT with
                ' six decimals.
                _sql = "select p.serNo, " &
                       "       p.itemcd, " &
                       "       p.itemnm, " &
                       "       p.qty, " &
                       "       p.openQty, " &
                       "       ifnull(p.UoMCode,'') as UoMCode, " & _addSql &
                       "       '-1' as UgpEntry, " &
                       "       0 as itmsgrpcod, " &
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                       "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                       "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                       "       ifnull(p.bomClass,'') as bomClass, " &
                       "       ifnull(p.wTax,'N') as wTax, " &
                       "       ifnull(p.vatinc,'N') as vatinc, " &
                       "       ifnull(p.discount,0) as discount, " &
                       "       ifnull(p.discountamount,0) as discountamount, " &
                       "       p.inventoryUoM, " &
                       "       p.ItemsPerUnit, " &
                       "       p.taxCode, " &
                       "       p.taxAmount, " &
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
                       " else p.lineTotalForeign end),0)),6) as lineTotal, " &
                       "       p.lineCurrency, " &
                       "       p.currencyCode, " &
                       "       p.wrhse, " &
                       "       p.invlID as id, " &
                       "       ifnull(ocrCode,'') as ocrCode, " &
                       "       ifnull(ocrCode2, '') as ocrCode2, " &
                       "       ifnull(ocrCode3,'') as ocrCode3, " &
                       "       ifnull(ocrCode4,'') as ocrCode4, " &
                       "       ifnull(ocrCode5,'') as ocrCode5, " &
                       "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " &
                       "From invoicel p " &
                       "where p.transno='" & MySqlHelper.EscapeString(Session("transNo") & "") & "' " &
                       "       /*and ( " &
                       "                (ifnull(p.bomID,'0') = 0) " &
                       "                or " &
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                       "           )*/ " &
                       "Order by p.dtAdded,p.invlID  "
            End If
        Else
            If Session("transNo") = "" Then
                ' The left join keeps lines whose item code has no Item row. Those lines get
                ' UgpEntry '-1' and itmsgrpcod 0 from the ifnull defaults.
                _sql = "select p.serNo, " &
                       "       p.itemcd, " &
                       "       p.itemnm, " &
                       "       p.qty, " &
                       "       p.qty as openQty, " &
                       "       ifnull(p.UoMCode,'') as UoMCode, " &
                       "       ifnull(i.UgpEntry,'-1') as UgpEntry, " & _addSql &
                       "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " &
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                       "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                       "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                       "       ifnull(p.bomClass,'') as bomClass, " &
                       "       ifnull(p.wTax,'N') as wTax, " &
                       "       ifnull(p.vatinc,'N') as vatinc, " &
                       "       ifnull(p.discount,0) as discount, " &
                       "       ifnull(p.discountamount,0) as discountamount, " &
                       "       p.inventoryUoM, " &
                       "       p.ItemsPerUnit, " &
                       "       p.taxCode, " &
                       "       p.taxAmount, " &
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
                       " else p.lineTotalForeign end),0)),6) as lineTotal, " &
                       "       p.lineCurrency, " &
                       "       p.currencyCode, " &
                       "       p.wrhse, " &
                       "       p.invlID as id, " &
                       "       ifnull(ocrCode,'') as ocrCode, " &
                       "       ifnull(ocrCode2, '') as ocrCode2, " &
                       "       ifnull(ocrCode3,'') as ocrCode3, " &
                       "       ifnull(ocrCode4,'') as ocrCode4, " &
                       "       ifnull(ocrCode5,'') as ocrCode5, " &
                       "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " &
                       "From invoicel p " &
                       "Left Join Item I on p.itemcd = I.itmcode " &
                       "where p.transno='' " &
                       "       and p.lnstatus='' " &
                       "       and p.brcode='" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" &
                       "       and p.usercd='" & MySqlHelper.EscapeString(Session("usercd") & "") & "' " &
                       "       /*and ( " &
                       "                (ifnull(p.bomID,'0') = 0) " &
                       "                or " &
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                       "           )*/ " &
                       "Order by p.dtAdded,p.invlID  "
            Else
                ' This is the same saved-transaction filter as the Service variant, but with item
                ' group data from the Item join.
                _sql = "select p.serNo, " &
                       "       p.itemcd, " &
                       "       p.itemnm, " &
                       "       p.qty, " &
                       "       p.openQty, " &
                       "       ifnull(p.UoMCode,'') as UoMCode, " & _addSql &
                       "       ifnull(i.UgpEntry,'-1') as UgpEntry, " &
                       "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " &
                       "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                       "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                       "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                       "       ifnull(p.bomClass,'') as bomClass, " &
                       "       ifnull(p.wTax,'N') as wTax, " &
                       "       ifnull(p.vatinc,'N') as vatinc, " &
                       "       ifnull(p.discount,0) as discount, " &
                       "       ifnull(p.discountamount,0) as discountamount, " &
                       "       p.inventoryUoM, " &
                       "       p.ItemsPerUnit, " &
                       "       p.taxCode, " &
                       "       p.taxAmount, " &
                       "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
                       " else p.lineTotalForeign end),0)),6) as lineTotal, " &
                       "       p.lineCurrency, " &
                       "       p.currencyCode, " &
                       "       p.wrhse, " &
                       "       p.invlID as id, " &
                       "       ifnull(ocrCode,'') as ocrCode, " &
                       "       ifnull(ocrCode2, '') as ocrCode2, " &
                       "       ifnull(ocrCode3,'') as ocrCode3, " &
                       "       ifnull(ocrCode4,'') as ocrCode4, " &
                       "       ifnull(ocrCode5,'') as ocrCode5, " &
                       "       ifnull(p.WarrntTmpl,'') as WarrntTmpl " &
                       "From invoicel p " &
                       "Left Join Item I on p.itemcd = I.itmcode " &
                       "where p.transno='" & MySqlHelper.EscapeString(Session("transNo") & "") & "' " &
                       "       /*and ( " &
                       "                (ifnull(p.bomID,'0') = 0) " &
                       "                or " &
                       "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                       "           )*/ " &
                       "Order by p.dtAdded,p.invlID  "
            End If

        End If
        ' Whichever variant was chosen runs against the session's database. Its rows feed the
        ' grid, and its row count later decides whether the header fields get locked.
        _tbl = _Base.GetSQLQuery(_sql, Session("dbName"))
        ' The direction is flipped before it is used, so the first sort on a fresh page goes from
        ' the default "ASC" to "DESC" and sorts "expr DESC". The next call sorts ascending, and so
        ' on, whatever column is chosen.
        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = _tbl.AsDataView()

            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")

            dataView.Sort = sortExpression & " " & SortDirection

            ' The sorted view is bound instead of the raw table, so the DataTable's own row order
            ' is left unchanged.
            gvList.DataSource = dataView

        Else
            gvList.DataSource = _tbl
        End If

        gvList.DataBind()
        ' Column 16 and the add button are shown only while editing unsaved lines. For a saved
        ' transaction both are hidden. The indices follow the column order declared in the page
        ' markup.
        If Session("transNo") = "" Then
            gvList.Columns(16).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(16).Visible = False
            btnAddItem.Visible = False
        End If

        ' Service documents show column 3 and hide columns 4 to 8, 12, 15 and 19. Other types do
        ' the reverse. Reordering the markup columns would change which fields these indices
        ' affect.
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

        ' The totals query repeats the grid's filters but ignores document type. It always joins
        ' Item and adds wtaxAmount, which the grid queries do not select. Both tax columns default
        ' to 0 so the sums below never add a null.
        Dim _tblFooter As New DataTable
        If Session("transNo") = "" Then
            _sql = "select p.serNo, " &
                   "       p.itemcd, " &
                   "       p.itemnm, " &
                   "       p.qty, " &
                   "       p.qty as openQty, " &
                   "       ifnull(p.UoMCode,'') as UoMCode, " &
                   "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                   "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                   "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                   "       ifnull(p.bomClass,'') as bomClass, " &
                   "       p.discount, " &
                   "       p.inventoryUoM, " &
                   _addSql &
                   "       p.ItemsPerUnit, " &
                   "       p.taxCode, " &
                   "       ifnull(p.taxAmount,0) as taxAmount, " &
                   "       ifnull(p.wtaxAmount,0) as wtaxAmount, " &
                   "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
                   " else p.lineTotalForeign end),0)),6) as lineTotal, " &
                   "       p.lineCurrency, " &
                   "       p.currencyCode, " &
                   "       p.wrhse, " &
                   "       p.invlID as id, " &
                   "       p.ocrCode, " &
                   "       p.ocrCode2, " &
                   "       p.ocrCode3 " &
                   "From invoicel p " &
                   "Left Join Item I on p.itemcd = I.itmcode " &
                   "where p.transno='' " &
                   "       and p.lnstatus='' " &
                   "       and p.brcode='" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" &
                   "       and p.usercd='" & MySqlHelper.EscapeString(Session("usercd") & "") & "' " &
                   "       /*and ( " &
                   "                (ifnull(p.bomID,'0') = 0) " &
                   "                or " &
                   "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                   "           )*/ " &
                   "Order by p.dtAdded,p.invlID "
        Else
            ' Saved-transaction version of the totals query, filtered by transno only, like the
            ' grid.
            _sql = "select p.serNo, " &
                   "       p.itemcd, " &
                   "       p.itemnm, " &
                   "       p.qty, " &
                   "       p.qty as openQty, " &
                   "       ifnull(p.UoMCode,'') as UoMCode, " &
                   "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                   "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                   "       /*ifnull(p.bomID,'0')*/0 as bomID, " &
                   "       ifnull(p.bomClass,'') as bomClass, " &
                   "       p.discount, " &
                   "       p.inventoryUoM, " &
                   _addSql &
                   "       p.ItemsPerUnit, " &
                   "       p.taxCode, " &
                   "       ifnull(p.taxAmount,0) as taxAmount, " &
                   "       ifnull(p.wtaxAmount,0) as wtaxAmount, " &
                   "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " &
                   " else p.lineTotalForeign end),0)),6) as lineTotal, " &
                   "       p.lineCurrency, " &
                   "       p.currencyCode, " &
                   "       p.wrhse, " &
                   "       p.invlID as id, " &
                   "       p.ocrCode, " &
                   "       p.ocrCode2, " &
                   "       p.ocrCode3 " &
                   "From invoicel p " &
                   "Left Join Item I on p.itemcd = I.itmcode " &
                   "where p.transno='" & MySqlHelper.EscapeString(Session("transNo") & "") & "' " &
                   "       /*and ( " &
                   "                (ifnull(p.bomID,'0') = 0) " &
                   "                or " &
                   "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                   "           )*/ " &
                   "Order by p.dtAdded,p.invlID "
        End If



        ' The footer rows are fetched separately from _tbl. Only lineTotal, taxAmount, wtaxAmount
        ' and exchangeRate are read from them.
        _tblFooter = _Base.GetSQLQuery(_sql, Session("dbName"))
        ' These running sums start at zero. If no lines match, the footer shows 0 totals and the
        ' exchange rate box keeps its old value.
        Dim _docTotal As Double = 0
        Dim _taxAmount As Double = 0
        Dim _wTaxAmount As Double = 0
        For Each _invoiceRowFooter In _tblFooter.Rows

            ' lineTotal arrives as FORMAT text and is converted implicitly to Double when it is
            ' added.
            _docTotal += _invoiceRowFooter("lineTotal")
            _taxAmount += _invoiceRowFooter("taxAmount")
            _wTaxAmount += _invoiceRowFooter("wtaxAmount")

            ' The exchange rate box is rewritten for each row, so it ends up holding the last
            ' line's rate in dtAdded/invlID order.
            txtExchangeRate.Text = FormatNumber(CDbl(_invoiceRowFooter("exchangeRate")), 6)
        Next

        txtDocCurrency.Text = cboCurrency.SelectedValue
        ' Once the grid has at least one line, document type and exchange rate are locked. Nothing
        ' in this method enables them again when the lines are removed.
        If _tbl.Rows.Count > 0 Then
            cboDocType.Enabled = False
            txtExchangeRate.Enabled = False
        End If

        txtTotalBeforeDiscount.Text = _docTotal
        ' Tax is converted only when a currency other than 'PHP' is selected. For example, a
        ' summed tax of 12 at a rate of 56.5 shows 678. An empty selection or 'PHP' shows the sums
        ' as they are.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = _taxAmount
            txtWtaxAmount.Text = _wTaxAmount
        Else
            If cboCurrency.SelectedValue <> "PHP" Then
                ' This uses the rate just written into txtExchangeRate, so the loop above must run
                ' first.
                txtTax.Text = _taxAmount * CDbl(txtExchangeRate.Text)
                txtWtaxAmount.Text = _wTaxAmount * CDbl(txtExchangeRate.Text)
            Else
                txtTax.Text = _taxAmount
                txtWtaxAmount.Text = _wTaxAmount
            End If
        End If

        ' The net figure subtracts the possibly converted tax from the unconverted line total sum.
        ' For example, totals of 1120 and tax of 120 leave 1000.
        txtTotalBeforeDiscount.Text = CDbl(txtTotalBeforeDiscount.Text) - CDbl(txtTax.Text)

        ' Runs after every footer text box has been updated in this call.
        ComputeTotalPaymentDue()
    End Sub
End Class
