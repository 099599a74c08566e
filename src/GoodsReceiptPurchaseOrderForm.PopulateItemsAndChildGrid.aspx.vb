' Builds the purchase-order goods receipt line grid and its nested raw-material grids.
' PopulateItems loads either the current user's unsaved draft lines for the branch or the lines of
' the transaction in Session("grpotransNo"), binds them to gvList, and highlights lines whose
' recorded serial quantity doesn't match. Bill-of-materials components are kept out of the main
' grid and shown per parent row by DisplayChild. Show_Hide_ChildGrid toggles a row's component
' panel and records the open row and bomID in session, so PopulateItems can reopen it after
' rebinding. ShowAndHideDimension relabels or hides dimension columns from the dimension table,
' and every value spliced into SQL goes through EscapeSqlValue.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Makes a value fit for a single-quoted SQL literal by doubling backslashes first and then
    ''' single quotes; for example O'Brien\A becomes O''Brien\\A.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As Object) As String
        Return Replace(Replace(CStr(value), "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Relabels dimension columns from the dimension table. gvRow is expected to be the header row,
    ''' whose cells hold placeholder texts "Dimension 1" to "Dimension 5". An active dimension gets
    ''' its description as the caption, while an inactive or absent one has its whole column hidden.
    ''' Cells with any other text are left unchanged.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""

        Dim enable1 As String = ""
        Dim enable2 As String = ""
        Dim enable3 As String = ""
        Dim enable4 As String = ""
        Dim enable5 As String = ""

        Dim capt1 As String = ""
        Dim capt2 As String = ""
        Dim capt3 As String = ""
        Dim capt4 As String = ""
        Dim capt5 As String = ""

        ' ifnull turns an unset flag into 0 and an unset description into empty text, so only a
        ' stored 1 enables a column.
        sql = "Select dimName, " _
        & "       ifnull(dimActive,0) as dimActive, " _
        & "       ifnull(DimDesc,'') as DimDesc " _
        & "From dimension " _
        & "Order by dimcode "

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))

        ' Each of the five names keeps the flag and caption of its last matching row in dimcode
        ' order. A name absent from the table leaves its flag empty, and that counts as inactive
        ' below.
        For Each row In dt.Rows
            Select Case row("dimName")
                Case Is = "Dimension 1"
                    enable1 = row("dimActive")
                    capt1 = row("DimDesc")
                Case Is = "Dimension 2"
                    enable2 = row("dimActive")
                    capt2 = row("DimDesc")
                Case Is = "Dimension 3"
                    enable3 = row("dimActive")
                    capt3 = row("DimDesc")
                Case Is = "Dimension 4"
                    enable4 = row("dimActive")
                    capt4 = row("DimDesc")
                Case Is = "Dimension 5"
                    enable5 = row("dimActive")
                    capt5 = row("DimDesc")
            End Select

        Next

        ' i counts cell positions and is used to index gv.Columns, so the row must have one cell
        ' per column in the same order. For example, a third cell reading "Dimension 2" that is
        ' inactive hides gv.Columns(2).
        Dim i As Integer = 0
        For Each item As DataControlFieldCell In gvRow.Cells
            Select Case item.Text
                Case Is = "Dimension 1"
                    If enable1 = "1" Then
                        item.Text = capt1
                    Else
                        gv.Columns(i).Visible = False
                    End If

                Case Is = "Dimension 2"
                    If enable2 = "1" Then
                        item.Text = capt2
                    Else
                        gv.Columns(i).Visible = False
                    End If

                Case Is = "Dimension 3"
                    If enable3 = "1" Then
                        item.Text = capt3
                    Else
                        gv.Columns(i).Visible = False
                    End If


                Case Is = "Dimension 4"
                    If enable4 = "1" Then
                        item.Text = capt4
                    Else
                        gv.Columns(i).Visible = False
                    End If

                Case Is = "Dimension 5"
                    If enable5 = "1" Then
                        item.Text = capt5
                    Else
                        gv.Columns(i).Visible = False
                    End If

            End Select

            i += 1
        Next

    End Sub


    ''' <summary>
    ''' Reloads the main line grid and every control derived from it. Rebinding gvList rebuilds all
    ''' rows, which closes any open component panel, so the panel recorded in session is reopened
    ''' near the end.
    ''' </summary>
    Public Sub PopulateItems()
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""

        ' When attachments are required, posting is enabled only if at least one GRPO attachment
        ' exists for the typed transaction number and the delivery date box is still enabled.
        ' Without that setting, the post button is not touched here.
        If Session("Q_GRPORequireUpload") = "Y" Then
            sql = "Select id " _
                & "From fileattachment " _
                & "Where transNo = '" & EscapeSqlValue(Trim(txtTransNo.Text)) & "' " _
                & "And parentModule = 'GRPO' "

            dt = clsBase.GetSQLQuery(sql, Session("dbName"))

            If dt.Rows.Count > 0 Then
                If Me.txtDeliveryDate.Enabled Then
                    Me.btnPost.Enabled = True
                Else
                    Me.btnPost.Enabled = False
                End If
            Else
                Me.btnPost.Enabled = False
            End If
        End If


        ' An empty grpotransNo means an unsaved receipt. Its lines are those with empty transno
        ' and lnstatus for this branch and user, and open quantity equals quantity. Serial counts
        ' include only records this user added for the same line (LID = grpolID). Plain lines
        ' (bomID 0) and FG parents are listed, while RM components are left for the child grid.
        If Session("grpotransNo") = "" Then
            sql = "select p.serNo, " _
                & "       p.itemcd, " _
                & "       p.itemnm, " _
                & "       p.qty, " _
                & "       p.qty as openQty, " _
                & "       ifnull(p.UoMCode,'') as UoMCode, " _
                & "       ifnull(p.wrhse,'') as wrhse, " _
                & "       ifnull(p.itemsperunit,0) as itemsperunit, " _
                & "       format(ifnull(p.unitPrice,0),2) as uprice, " _
                & "       format((ifnull(p.unitPrice,0) * p.qty),2) as totalPrice, " _
                & " 	     Ifnull(i.manageItemBy,'None') as manageItemBy, " _
                & "   ifnull(p.exchangeRate,'1') as exchangeRate, " _
                & "       (Case Ifnull(i.manageItemBy,'None') " _
                & "           When 'None' then 0 " _
                & "           Else Ifnull(( " _
                & "                       Select sum(qty) " _
                & " 	                      From serialtrans  " _
                & " 	                     where itemcode = p.itemcd " _
                & " 	                           and isActive = '1' " _
                & " 	                           and LID = p.grpolID " _
                & " 	                           and fromModule = 'GRPO' " _
                & " 	                           and transNo = '" & EscapeSqlValue(Trim(Session("grpotransNo"))) & "' " _
                & " 	                           and addedByUser = '" & EscapeSqlValue(Trim(Session("usercd"))) & "' " _
                & " 	                      ),0) " _
                & "       End) as noOfSerial, " _
                & "       ifnull(p.bomID,'0') as bomID, " _
                & "       ifnull(p.vatinc,'N') as vatinc, " _
                & "       ifnull(p.bomClass,'') as bomClass, " _
                & "       p.taxCode, " _
                & "       p.taxAmount, " _
                & "       p.grpolID " _
                & "From grpol p " _
                & "Left Join Item I " _
                & "on p.itemcd = I.itmcode " _
                & "where p.transno='' " _
                & "       and p.lnstatus='' " _
                & "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" _
                & "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " _
                & "       and ( " _
                & "                (ifnull(p.bomID,'0') = 0) " _
                & "                or " _
                & "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " _
                & "           ) " _
                & "Order by grpolID "
        Else
            ' For a saved receipt, lines are chosen by transaction number alone, openQty comes
            ' from the stored column, and serial counts are not limited to one user.
            sql = "select p.serNo, " _
                & "       p.itemcd, " _
                & "       p.itemnm, " _
                & "       p.qty, " _
                & "       ifnull(p.openQty,0) as openQty, " _
                & "       ifnull(p.UoMCode,'') as UoMCode, " _
                & "       ifnull(p.wrhse,'') as wrhse, " _
                & "       ifnull(p.itemsperunit,0) as itemsperunit, " _
                & "       format(ifnull(p.unitPrice,0),2) as uprice, " _
                & "       format((ifnull(p.unitPrice,0) * p.qty),2) as totalPrice, " _
                & " 	     Ifnull(i.manageItemBy,'None') as manageItemBy, " _
                & "   ifnull(p.exchangeRate,'1') as exchangeRate, " _
                & "       (Case Ifnull(i.manageItemBy,'None') " _
                & "           When 'None' then 0 " _
                & "           Else Ifnull(( " _
                & "                       Select sum(qty) " _
                & " 	                      From serialtrans  " _
                & " 	                     where itemcode = p.itemcd " _
                & " 	                           and isActive = '1' " _
                & " 	                           and LID = p.grpolID " _
                & " 	                           and fromModule = 'GRPO' " _
                & " 	                           and transNo = '" & EscapeSqlValue(Trim(Session("grpotransNo"))) & "' " _
                & " 	                      ),0) " _
                & "       End) as noOfSerial, " _
                & "       ifnull(p.bomID,'0') as bomID, " _
                & "       ifnull(p.vatinc,'N') as vatinc, " _
                & "       ifnull(p.bomClass,'') as bomClass, " _
                & "       p.taxCode, " _
                & "       p.taxAmount, " _
                & "       p.grpolID " _
                & "From grpol p " _
                & "Left Join Item I " _
                & "on p.itemcd = I.itmcode " _
                & "where p.transno='" & EscapeSqlValue(Session("grpotransNo")) & "' " _
                & "       and ( " _
                & "                (ifnull(p.bomID,'0') = 0) " _
                & "                or " _
                & "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " _
                & "           ) " _
                & "Order by grpolID "
        End If

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

        ' Column 8 and the add-item button appear only while editing a draft, and a saved receipt
        ' hides both. Column numbers are positions in the grid's declared column list.
        If Session("grpotransNo") = "" Then
            gvList.Columns(8).Visible = True

            If Session("Q_GRPOShowAddItem") = "Y" Then
                btnAddItem.Visible = True
            Else
                btnAddItem.Visible = False
            End If


        Else
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = False
        End If

        ' The price column, position 12, follows the Q_GRPOShowPrice setting.
        If Session("Q_GRPOShowPrice") = "Y" Then
            gvList.Columns(12).Visible = True
        Else
            gvList.Columns(12).Visible = False
        End If

        ' Once any line exists the document type control is disabled. With no lines, its enabled
        ' state is left as it was.
        If dt.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        Dim totalPayment As Double = 0
        Dim totalQty As Double = 0
        Dim rowIdx As Integer = 0

        For Each row In dt.Rows
            ' Every row overwrites the exchange-rate box, so it ends up showing the last line's
            ' rate to two decimals.
            txtExchangeRate.Text = FormatNumber(CDbl(row("exchangeRate")), 2)

            ' For VAT-inclusive lines the tax is taken off the line total; for example, a total of
            ' 112.00 with tax of 12.00 adds 100.00.
            If row("vatinc") = "Y" Then
                totalPayment += CDbl(row("totalPrice")) - CDbl(row("taxAmount"))
            Else
                totalPayment += CDbl(row("totalPrice"))
            End If

            totalQty += CDbl(row("qty"))

            ' Lines whose item has a manageItemBy other than None must have serial quantity equal
            ' to qty divided by items per unit. For example, qty 12 at 6 per unit expects 2, so 2
            ' recorded gives white and anything else gives light yellow. An itemsperunit of 0
            ' makes the Double quotient infinite or NaN, which never matches, so the row goes
            ' yellow. rowIdx relies on gvList rows lining up with dt rows.
            If UCase(row("manageItemBy")) <> "NONE" And (row("bomID") = "0" Or (row("bomID") <> "0" And row("bomClass") = "RM")) Then
                If CDbl(row("qty")) / CDbl(row("itemsperunit")) <> CDbl(row("noOfSerial")) Then
                    gvList.Rows(rowIdx).BackColor = Color.LightYellow
                Else
                    gvList.Rows(rowIdx).BackColor = Color.White
                End If
            End If
            rowIdx += 1
        Next

        ' Both session values are numeric only while Show_Hide_ChildGrid has a row open, because
        ' closing it stores empty strings. The row's button state is flipped from whatever the
        ' freshly bound row carries, and DisplayChild reloads the components either way.
        If IsNumeric(Session("shownRowIndex")) And IsNumeric(Session("shownBomID")) Then
            Dim imgShowHide As ImageButton = TryCast(gvList.Rows(Session("shownRowIndex")).FindControl("imgShow"), ImageButton)
            If imgShowHide.CommandArgument = "Show" Then
                gvList.Rows(Session("shownRowIndex")).FindControl("pnlRawmaterials").Visible = True
                imgShowHide.CommandArgument = "Hide"
                imgShowHide.ImageUrl = "~/images/minus.png"
            Else
                gvList.Rows(Session("shownRowIndex")).FindControl("pnlRawmaterials").Visible = False
                imgShowHide.CommandArgument = "Show"
                imgShowHide.ImageUrl = "~/images/plus.png"
            End If

            DisplayChild(gvList.Rows(Session("shownRowIndex")), Session("shownBomID"))
        End If

        ' ComputeTotalPaymentDue is called after the grid already holds its new rows.
        lblTotalQty.Text = FormatNumber(totalQty, 2)
        ComputeTotalPaymentDue()
    End Sub

    ''' <summary>
    ''' Fills the component grid nested in a main-grid row with the RM lines sharing bomID,
    ''' highlights incomplete serial entry, and writes a footer subtotal. A bomID of "0" marks a
    ''' line without a bill of materials and leaves the child grid untouched.
    ''' </summary>
    Public Sub DisplayChild(ByRef row As System.Web.UI.WebControls.GridViewRow, ByRef bomID As String)
        Dim gvChild As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""

        If Not bomID = "0" Then
            ' Draft components use the same branch, user and empty-status filters as the main
            ' draft query, narrowed to bomClass RM with this bomID. The serial subquery has no LID
            ' condition, so it sums every active GRPO serial record of that item code for the
            ' transaction and user.
            If Session("grpotransNo") = "" Then
                sql = "select p.serNo, " _
                    & "       p.itemcd, " _
                    & "       p.itemnm, " _
                    & "       p.qty, " _
                    & "       p.qty as openQty, " _
                    & "       ifnull(p.UoMCode,'') as UoMCode, " _
                    & "       format(ifnull(p.unitPrice ,0), 2) as rmuprice, " _
                    & "       format((ifnull(p.unitPrice,0) * p.qty), 2) as totalPrice, " _
                    & " 	     Ifnull(i.manageItemBy,'None') as manageItemBy, " _
                    & "       (Case Ifnull(i.manageItemBy,'None') " _
                    & "           When 'None' then 0 " _
                    & "           Else Ifnull(( " _
                    & "                       Select sum(qty) " _
                    & " 	                      From serialtrans  " _
                    & " 	                     where itemcode = p.itemcd " _
                    & " 	                           and isActive = '1' " _
                    & " 	                           and fromModule = 'GRPO' " _
                    & " 	                           and transNo = '" & EscapeSqlValue(Trim(Session("grpotransNo"))) & "' " _
                    & " 	                           and addedByUser = '" & EscapeSqlValue(Trim(Session("usercd"))) & "' " _
                    & " 	                      ),0) " _
                    & "       End) as noOfSerial, " _
                    & "       ifnull(p.bomID,'0') as bomID, " _
                    & "       ifnull(p.bomClass,'') as bomClass, " _
                    & "       p.grpolID " _
                    & "From grpol p " _
                    & "Left Join Item I " _
                    & "on p.itemcd = I.itmcode " _
                    & "where p.transno='' " _
                    & "       and p.lnstatus='' " _
                    & "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" _
                    & "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " _
                    & "       and ifnull(p.bomID,'0') = '" & EscapeSqlValue(bomID) & "' " _
                    & "       and ifnull(p.bomClass,'')='RM' " _
                    & "Order by grpolid "
            Else
                ' Saved components are keyed by transaction number, bomID and bomClass RM only,
                ' with openQty from the stored column.
                sql = "select p.serNo, " _
                    & "       p.itemcd, " _
                    & "       p.itemnm, " _
                    & "       p.qty, " _
                    & "       p.openQty as openQty, " _
                    & "       ifnull(p.UoMCode,'') as UoMCode, " _
                    & "       format(ifnull(p.unitPrice ,0), 2) as rmuprice, " _
                    & "       format((ifnull(p.unitPrice,0) * p.qty), 2) as totalPrice, " _
                    & " 	     ifnull(i.manageItemBy,'None') as manageItemBy, " _
                    & " 	     Ifnull(i.manageItemBy,'None') as manageItemBy, " _
                    & "       (Case Ifnull(i.manageItemBy,'None') " _
                    & "           When 'None' then 0 " _
                    & "           Else Ifnull(( " _
                    & "                       Select sum(qty) " _
                    & " 	                      From serialtrans  " _
                    & " 	                     where itemcode = p.itemcd " _
                    & " 	                           and isActive = '1' " _
                    & " 	                           and fromModule = 'GRPO' " _
                    & " 	                           and transNo = '" & EscapeSqlValue(Trim(Session("grpotransNo"))) & "' " _
                    & " 	                      ),0) " _
                    & "       End) as noOfSerial, " _
                    & "       ifnull(p.bomID,'0') as bomID, " _
                    & "       ifnull(p.bomClass,'') as bomClass, " _
                    & "       p.grpolID " _
                    & "From grpol p " _
                    & "Left Join Item I " _
                    & "on p.itemcd = I.itmcode " _
                    & "where p.transno='" & EscapeSqlValue(Session("grpotransNo")) & "' " _
                    & "       and ifnull(p.bomID,'0') = '" & EscapeSqlValue(bomID) & "' " _
                    & "       and ifnull(p.bomClass,'')='RM' " _
                    & "Order by grpolid "
            End If

            dt = clsBase.GetSQLQuery(sql, Session("dbName"))

            ' The child grid's ToolTip carries the bomID it was loaded for.
            gvChild.ToolTip = bomID
            gvChild.DataSource = dt
            gvChild.DataBind()

            Dim subTotal As Double = 0
            Dim rowIdx As Integer = 0

            For Each child In dt.Rows
                ' totalPrice arrives as formatted text and is converted implicitly when added; the
                ' running sum becomes the footer subtotal.
                subTotal = subTotal + child("totalPrice")

                ' Every row here is RM with a nonzero bomID, so only manageItemBy decides whether
                ' the row is checked. Components compare qty directly with the serial quantity,
                ' without the items-per-unit division used in the main grid, so qty 5 needs 5
                ' recorded. A mismatch clears the CSS class and paints the row light yellow, while
                ' a match applies myclass.
                If UCase(child("manageItemBy")) <> "NONE" And (child("bomID") = "0" Or (child("bomID") <> "0" And child("bomClass") = "RM")) Then
                    If CDbl(child("qty")) <> CDbl(child("noOfSerial")) Then
                        gvChild.Rows(rowIdx).CssClass = ""
                        gvChild.Rows(rowIdx).BackColor = Color.LightYellow
                    Else
                        gvChild.Rows(rowIdx).CssClass = "myclass"
                    End If
                End If

                rowIdx += 1

            Next

            ' Only when components exist, cell 5 gets the label and cell 6 the right-aligned
            ' two-decimal sum, shown for example as 1,500.00.
            If dt.Rows.Count > 0 Then
                gvChild.FooterRow.Cells(5).Text = " Subtotal:"
                gvChild.FooterRow.Cells(6).Text = FormatNumber(subTotal, 2)
                gvChild.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
            End If
        End If


    End Sub


    ''' <summary>
    ''' Handles clicks on the plus/minus image in a main-grid row, whose NamingContainer is that
    ''' row. CommandArgument holds the toggle state. Show opens the panel, loads its components and
    ''' stores the row index and bomID in session so PopulateItems can reopen it after a rebind.
    ''' Hide closes the panel and blanks both session values.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As System.EventArgs)
        With TryCast(sender, ImageButton)
            Dim row As GridViewRow = TryCast(.NamingContainer, GridViewRow)
            If .CommandArgument = "Show" Then
                row.FindControl("pnlRawmaterials").Visible = True
                .CommandArgument = "Hide"
                .ImageUrl = "~/images/minus.png"

                ' The bomID is read from gvList's data key for this row, so the grid's data key
                ' must be the line's bomID.
                Dim bomID As String = gvList.DataKeys(row.RowIndex).Value.ToString()
                Dim GridView2 As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
                Session("shownBomID") = bomID
                Session("shownRowIndex") = row.RowIndex

                DisplayChild(row, bomID)
            Else
                row.FindControl("pnlRawmaterials").Visible = False
                .CommandArgument = "Show"
                .ImageUrl = "~/images/plus.png"

                ' Storing empty strings makes the IsNumeric test in PopulateItems fail, so no
                ' panel is reopened on the next reload.
                Session("shownBomID") = ""
                Session("shownRowIndex") = ""
            End If
        End With
    End Sub

End Class
