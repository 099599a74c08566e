' Fills the delivery form's item grid and its totals. PopulateItems reads the delivery's lines
' from deliveryl, binds them to gvList, sums quantity, tax and pre-discount amount, and flags
' serial-managed lines whose serial count does not match. It reads either the current user's
' unsaved draft lines for the branch or the lines of the saved transaction in Session("transNo").
' Raw-material lines under a bill-of-materials parent appear in a nested grid filled by
' DisplayChild, which Show_Hide_ChildGrid opens and closes. The open row index and bomID are kept
' in Session so PopulateItems can reopen that row after a rebind, and ComputeTotalPaymentDue runs
' last to turn the totals boxes into the amount due.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Math
Imports System.Net.NetworkCredential
Imports CrystalDecisions.Web
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Reporting
Imports System.Web.UI.WebControls

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page


#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function
#End If

    ''' <summary>
    ''' Rebinds gvList and rewrites the exchange-rate, total-before-discount, tax and quantity boxes
    ''' from the query result on every call, so those boxes are replaced while the discount and
    ''' freight boxes are only reformatted.
    ''' </summary>
    Sub PopulateItems()

        Dim DT As New DataTable
        Dim GData As New BasePage
        Dim lSQL As String = ""
        Dim tSQL As String = ""
        Dim cHeader As New DataTable
        cHeader = CustomFields(g_TableNameLine)
        ' Builds one select fragment per custom line field, each mapping a null to an empty string
        ' under the alias U_<aliasID>. Every piece ends with a comma, so the fragment is spliced
        ' in before further columns. With no custom fields it stays empty and the select is
        ' unchanged.
        For Each drow In cHeader.Rows
            If Trim(tSQL) = "" Then
                tSQL = "ifnull(U_" & drow("aliasID") & ",'') as U_" & drow("aliasID") & ","
            Else
                tSQL = tSQL & "ifnull(U_" & drow("aliasID") & ",'') as U_" & drow("aliasID") & ","
            End If
        Next





        ' An empty transNo means the delivery is not saved yet. Its lines are then found by an
        ' empty transno plus branch and user instead of by transaction number.
        If Session("transNo") = "" Then
            ' Draft lines are limited to open ones (empty lnstatus) of this branch and user with a
            ' positive quantity, oldest first. The serial count only includes serials this user
            ' added. lineTotal takes the local amount when the line currency is PHP and the
            ' foreign amount otherwise.
            lSQL = "select p.serNo, " & _
                    "       p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty, " & _
                    "        IFNULL(p.openqty, IFNULL(p.qty, 1)) AS openQty, " & _
                    "       ifnull(p.UoMCode,'') as UoMCode, " & _
                    "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                    "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                    "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass, " & _
                    "       ifnull(p.vatinc,'N') as vatinc, " & tsql & _
                    "       p.discount, " & _
                    "       p.inventoryUoM, " & _
                    "       ifnull(p.ItemsPerUnit,1) as ItemsPerUnit, " & _
                    "       p.taxCode, " & _
                    "       ifnull(p.taxAmount,0 ) as taxAmount, " & _
                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                    "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                    "       (Case Ifnull(i.manageItemBy,'None') " & _
                    "           When 'None' then 0 " & _
                    "           Else Ifnull(( " & _
                    "                       Select sum(qty)  " & _
                    "                       From serialtrans  " & _
                    "                        where itemcode = p.itemcd " & _
                    "                               and isActive = '1' " & _
                    "                               and fromModule = 'DEL' " & _
                    "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                    "                               and addedByUser = '" & SqlText(Trim(Session("usercd"))) & "' " & _
                    "                      ),0) " & _
                    "       End) as noOfSerial, " & _
                    "       ifnull(p.bomID,'0') as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass, " & _
                    "       p.lineCurrency, " & _
                    "       p.currencyCode, " & _
                    "       p.wrhse, " & _
                    "       p.dellID, " & _
                    "       ifnull(p.taxAmount,0 ) as taxAmount, " & _
                    "       ifnull(ocrCode,'') as ocrCode, " & _
                    "       ifnull(ocrCode2,'') as ocrCode2, " & _
                    "       ifnull(ocrCode3,'') as ocrCode3, " & _
                    "       ifnull(ocrCode4,'') as ocrCode4, " & _
                    "       ifnull(ocrCode5,'') as ocrCode5 " & _
                    "From deliveryl p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='' and p.qty > 0 " & _
                    "       and p.lnstatus='' " & _
                    "       and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                    "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                    "       /*and ( " & _
                    "                (ifnull(p.bomID,'0') = 0) " & _
                    "                or " & _
                    "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                    "           )*/ " & _
                    "Order by p.dtAdded "
        Else
            ' Saved lines are selected by transaction number alone, with no branch, user or
            ' line-status filter. The serial subquery likewise counts serials from any user for
            ' that transaction.
            lSQL = "select p.serNo, " & _
                    "       p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty, " & _
                    "        IFNULL(p.openqty, IFNULL(p.qty, 1)) AS openQty, " & _
                    "       ifnull(p.UoMCode,'') as UoMCode, " & _
                    "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                    "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
                    "       /*ifnull(p.bomID,'0')*/0 as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass, " & _
                    "       ifnull(p.vatinc,'N') as vatinc, " & _
                    "       p.discount, " & _
                    "       p.inventoryUoM, " & tsql & _
                    "       ifnull(p.ItemsPerUnit,1) as ItemsPerUnit, " & _
                    "       p.taxCode, " & _
                    "       ifnull(p.taxAmount,0 ) as taxAmount, " & _
                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                    "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                    "       (Case Ifnull(i.manageItemBy,'None') " & _
                    "           When 'None' then 0 " & _
                    "           Else Ifnull(( " & _
                    "                       Select sum(qty)  " & _
                    "                       From serialtrans  " & _
                    "                        where itemcode = p.itemcd " & _
                    "                               and isActive = '1' " & _
                    "                               and fromModule = 'DEL' " & _
                    "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                    "                      ),0) " & _
                    "       End) as noOfSerial, " & _
                    "       ifnull(p.bomID,'0') as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass, " & _
                    "       p.lineCurrency, " & _
                    "       p.currencyCode, " & _
                    "       p.wrhse, " & _
                    "       p.dellID, " & _
                    "       ifnull(p.taxAmount,0 ) as taxAmount, " & _
                    "       ifnull(ocrCode,'') as ocrCode, " & _
                    "       ifnull(ocrCode2,'') as ocrCode2, " & _
                    "       ifnull(ocrCode3,'') as ocrCode3, " & _
                    "       ifnull(ocrCode4,'') as ocrCode4, " & _
                    "       ifnull(ocrCode5,'') as ocrCode5 " & _
                    "From deliveryl p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='" & SqlText(Session("transNo")) & "' and p.qty > 0 " & _
                    "       /*and ( " & _
                    "                (ifnull(p.bomID,'0') = 0) " & _
                    "                or " & _
                    "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                    "           )*/ " & _
                    "Order by p.dtAdded "
        End If

        ' The result feeds both the grid binding and the totals loop below, so both see the same
        ' rows in the same order.
        DT = GData.GetSQLQuery(lSQL, Session("dbName"))

        gvList.DataSource = DT
        gvList.DataBind()

        ' Grid column index 8 and the add-item button are shown only while the delivery is still a
        ' draft.
        If Session("transNo") = "" Then
            gvList.Columns(8).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = False
        End If

        Dim tBforeDiscount As Double = 0
        Dim tQty As Double = 0
        Dim tTax As Double = 0
        Dim rowCtr As Integer = 0
        ' rowCtr assumes each DataTable row was bound to the grid row with the same position, so
        ' gvList.Rows(rowCtr) is the row for drow.
        For Each drow In DT.Rows
            tQty = tQty + CDbl(drow("qty"))
            tTax = tTax + CDbl(drow("taxAmount"))

            ' Overwritten on every row, so the box ends up holding the exchange rate of the last
            ' line, or keeps its old value when there are no lines.
            txtExchangeRate.Text = FormatNumber(CDbl(drow("exchangeRate")), 6)

            ' VAT-inclusive lines count net of tax. For example, lineTotal 112 with taxAmount 12
            ' adds 100 when vatinc is Y, but adds 112 when it is N.
            If drow("vatinc") = "Y" Then
                tBforeDiscount = tBforeDiscount + (CDbl(drow("lineTotal")) - CDbl(drow("taxAmount")))
            Else
                tBforeDiscount = tBforeDiscount + CDbl(drow("lineTotal"))
            End If

            ' Only serial-managed items that are either outside a bill of materials or
            ' raw-material lines are checked. Serials are counted in inventory units, so qty 2
            ' with 6 items per unit needs 12 serials to stay white, and any other count turns the
            ' row light yellow.
            If UCase(drow("manageItemBy")) <> "NONE" And (drow("bomID") = "0" Or (drow("bomID") <> "0" And drow("bomClass") = "RM")) Then
                If CDbl(drow("qty")) * CDbl(drow("itemsperunit")) = CDbl(drow("noOfSerial")) Then
                    gvList.Rows(rowCtr).BackColor = Color.White
                Else
                    gvList.Rows(rowCtr).BackColor = Color.LightYellow
                End If
            End If
            rowCtr = rowCtr + 1
        Next

        ' Session values are numeric only while a child grid is open, because hiding it stores
        ' empty strings. The panel is flipped from the state the rebound button now reports, and
        ' then its raw-material grid is refilled.
        If IsNumeric(Session("shownRowIndex")) And IsNumeric(Session("shownBomID")) Then
            Dim imgShowHide1 As ImageButton = TryCast(gvList.Rows(Session("shownRowIndex")).FindControl("imgShow"), ImageButton)
            If imgShowHide1.CommandArgument = "Show" Then
                gvList.Rows(Session("shownRowIndex")).FindControl("pnlRawmaterials").Visible = True
                imgShowHide1.CommandArgument = "Hide"
                imgShowHide1.ImageUrl = "~/images/minus.png"
            Else
                gvList.Rows(Session("shownRowIndex")).FindControl("pnlRawmaterials").Visible = False
                imgShowHide1.CommandArgument = "Show"
                imgShowHide1.ImageUrl = "~/images/plus.png"
            End If
            DisplayChild(gvList.Rows(Session("shownRowIndex")), Session("shownBomID"))
        End If

        ' Stored unformatted here. ComputeTotalPaymentDue rounds it to two decimals immediately
        ' afterwards.
        txtTotalBeforeDiscount.Text = tBforeDiscount

        txtTax.Text = tTax
        lblTotalQty.Text = FormatNumber(tQty, 6)
        ComputeTotalPaymentDue()
    End Sub


    ''' <summary>
    ''' Fills the nested raw-material grid of one parent row with the RM lines that share its bomID,
    ''' then adds a price subtotal and serial highlighting.
    ''' </summary>
    Sub DisplayChild(ByRef row As GridViewRow, ByRef bomID As String)

        Dim childGrid As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
        Dim dtSO As New DataTable
        Dim GData As New BasePage

        ' A bomID of "0" marks a line outside any bill of materials, which has no raw materials to
        ' list.
        If bomID = "0" Then Exit Sub

        Dim lSQL As String = ""
        ' Draft raw materials use the same branch, user and open-status filters as the parent
        ' query. openQty is simply the line quantity here.
        If Session("transNo") = "" Then
            lSQL = "select p.serNo, " & _
                    "       p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty, " & _
                    "       p.qty as openQty, " & _
                    "       ifnull(p.UoMCode,'') as UoMCode, " & _
                    "       format(ifnull(p.unitPrice ,0), 6) as rmuprice, " & _
                    "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice,  " & _
                    "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                    "       (Case Ifnull(i.manageItemBy,'None') " & _
                    "           When 'None' then 0 " & _
                    "           Else Ifnull(( " & _
                    "                       Select sum(qty)  " & _
                    "                       From serialtrans  " & _
                    "                        where itemcode = p.itemcd " & _
                    "                               and isActive = '1' " & _
                    "                               and fromModule = 'DEL' " & _
                    "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                    "                               and addedByUser = '" & SqlText(Trim(Session("usercd"))) & "' " & _
                    "                      ),0) " & _
                    "       End) as noOfSerial, " & _
                    "       ifnull(p.bomID,'0') as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass " & _
                    "From deliveryl p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='' " & _
                    "       and p.lnstatus='' " & _
                    "       and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                    "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                    "       and ifnull(p.bomID,'0') = '" & SqlText(bomID) & "' " & _
                    "       and ifnull(p.bomClass,'')='RM' " & _
                    "Order by dellID "
        Else
            ' Saved raw materials are matched only by transaction number and bomID. openQty is
            ' read from the stored column.
            lSQL = "select p.serNo, " & _
                    "       p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty, " & _
                    "       p.openQty as openQty, " & _
                    "       ifnull(p.UoMCode,'') as UoMCode, " & _
                    "       format(ifnull(p.unitPrice ,0), 6) as rmuprice, " & _
                    "       format((ifnull(p.unitPrice,0) * p.qty), 6) as totalPrice,  " & _
                    "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                    "       (Case Ifnull(i.manageItemBy,'None') " & _
                    "           When 'None' then 0 " & _
                    "           Else Ifnull(( " & _
                    "                       Select sum(qty)  " & _
                    "                       From serialtrans  " & _
                    "                        where itemcode = p.itemcd " & _
                    "                               and isActive = '1' " & _
                    "                               and fromModule = 'DEL' " & _
                    "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                    "                      ),0) " & _
                    "       End) as noOfSerial, " & _
                    "       ifnull(p.bomID,'0') as bomID, " & _
                    "       ifnull(p.bomClass,'') as bomClass " & _
                    "From deliveryl p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                    "       and ifnull(p.bomID,'0') = '" & SqlText(bomID) & "' " & _
                    "       and ifnull(p.bomClass,'')='RM' " & _
                    "Order by dellID "
        End If

        dtSO = GData.GetSQLQuery(lSQL, Session("dbName"))


        ' The child grid carries its parent's bomID in ToolTip, so later handlers can tell which
        ' bill of materials it shows.
        childGrid.ToolTip = bomID
        childGrid.DataSource = dtSO
        childGrid.DataBind()

        Dim vSubTotal As Double = 0
        Dim i As Integer = 0
        ' totalPrice comes back as formatted text from the query and is converted to Double as it
        ' is added. For example, two lines of 3 × 10 and 1 × 5 give a subtotal of 35.
        For Each drow In dtSO.Rows
            vSubTotal = vSubTotal + drow("totalPrice")
            If UCase(drow("manageItemBy")) <> "NONE" And (drow("bomID") = "0" Or (drow("bomID") <> "0" And drow("bomClass") = "RM")) Then
                ' Unlike the parent grid, the quantity is compared to the serial count directly,
                ' with no items-per-unit factor. Matching rows get the myclass style, and other
                ' rows lose their style and turn light yellow.
                If CDbl(drow("qty")) = CDbl(drow("noOfSerial")) Then
                    childGrid.Rows(i).CssClass = "myclass"
                Else
                    childGrid.Rows(i).CssClass = ""
                    childGrid.Rows(i).BackColor = Color.LightYellow
                End If
            End If
            i = i + 1
        Next
        ' The subtotal label and amount go into footer cells 5 and 6 only when at least one
        ' raw-material line was found.
        If dtSO.Rows.Count > 0 Then
            childGrid.FooterRow.Cells(5).Text = " Subtotal:"
            childGrid.FooterRow.Cells(6).Text = FormatNumber(vSubTotal, 6)
            childGrid.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
        End If

    End Sub

    ''' <summary>
    ''' Click handler for a row's show/hide image. The button's CommandArgument holds the state it
    ''' will switch to, and its naming container is the parent grid row.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The row's data key is used as the bomID that selects its raw-material lines.
            Dim bomID As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim childGrid As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)

            ' Remembering the open row lets PopulateItems reopen the same child grid after the
            ' parent grid is rebound.
            Session("shownBomID") = bomID
            Session("shownRowIndex") = row.RowIndex
            DisplayChild(row, bomID)

        Else
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
            ' Empty strings fail the IsNumeric checks in PopulateItems, so no child grid is
            ' reopened on the next rebind.
            Session("shownBomID") = ""
            Session("shownRowIndex") = ""
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a bomID above zero whose class is FG after trimming. For example, ("FG
    ''' ", 5) gives True, while ("FG", 0) or ("RM", 5) give False.
    ''' </summary>
    Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Normalizes the four amount boxes to two decimals, replacing any non-numeric entry with 0.00,
    ''' before the sum reads them back.
    ''' </summary>
    Sub ComputeTotalPaymentDue()
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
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

        ' Amount due is before-discount plus freight plus tax minus discount. For example, 100 +
        ' 10 + 12 − 5 gives 117.00.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)
    End Sub

End Class
