' Drives two popups on the delivery form: choosing serial or batch numbers for one delivery line,
' and searching for sales items to add. PopulateSerialAndBatches fills gvSerial, and
' btnAddSerialNoPop_Click reads that same grid back, checks it, then rewrites the line's pending
' rows in serialtrans. Both sides read the popup's text boxes (item code, line ID, required qty,
' items per unit) and the Session values dbName, usercd and transNo. The grid shows quantities in
' selling units, which are stock units divided by items per unit, and converts them back to stock
' units before storing. The item search lists matches, and btnSelect_Click adds the checked items
' to the delivery.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports BeldeTix.ReportClass
Imports System.Security.Cryptography
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports BeldeTix.SubClass
Imports System.Web.UI
Imports System.Web.UI.Page
Imports BeldeTix.LegacyDBO
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Math
Imports MySql.Data.MySqlClient

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted MySQL literal; every quoted value built from
    ''' user or session input below goes through it, while numeric values are inserted as CDbl
    ''' results.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Binds gvSerial for one delivery line and checks the rows that already hold a selected qty. A
    ''' blank mTransNo means the line is still a draft and lists selectable stock; otherwise the
    ''' line's saved picks are shown read-only.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy, ByVal lineID)
        Dim tempSerialData As New DataTable
        Dim tempSerialDB As New BasePage
        Dim sQuery As String = ""

        Dim tbin As String = ""

        lblSerialPopStat.Text = ""

        lblTotalSelected.Text = ""

        If Trim(mTransNo) = "" Then
            ' Available stock per serial is the OSRI remaining qty minus active, uncommitted DEL
            ' picks on other lines, converted to selling units. For example, with remqty 120, 24
            ' picked on other lines and 12 items per unit, the grid shows (120 - 24) * (1/12) = 8.
            ' The qty column is this line's own uncommitted pick, converted the same way.
            sQuery = "select serialNo, " & _
               "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
               "       (ifNull(remqty, 0) - ifnull((Select sum(qty) " & _
               "               From serialtrans  " & _
               "               where itemCode = O.itemCode " & _
               "                  and serialNo = O.serialNo " & _
               "                  and isActive = '1' " & _
               "                  and (fromModule = 'DEL' and LID <> '" & EscapeSqlText(Me.txtItemLineID.Text) & "') " & _
               "                  and transNo = '' " & _
               "              ),0)) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ")  as remqty, " & _
               "       ifNull((Select sum(qty) " & _
               "               From serialtrans  " & _
               "               where lid = '" & EscapeSqlText(lineID) & "' " & _
               "                  and itemCode = O.itemCode " & _
               "                  and serialNo = O.serialNo " & _
               "                  and isActive = '1' " & _
               "                  and fromModule = 'DEL' " & _
               "                  and transNo = '' " & _
               "              ), 0) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ") as qty " & _
               "From OSRI O where itemcode = '" & EscapeSqlText(mItemCode) & "' " & _
               "   and `status` = '0' " & _
               "   and  ifNull(remqty, 0) > 0 " & tbin & _
               "GROUP BY serialNo Order by expirationdate, dtAdded "
            ' Only the draft view lets the user change picks and save them.
            Me.btnAddSerialNoPop.Visible = True
            Me.gvSerial.Enabled = True
        Else
            ' A saved transaction reads its picks straight from serialtrans, so the grid shows
            ' what was stored rather than live stock.
            sQuery = "select serialNo, " & _
               "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
               "       ifNull(remqty, 0) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ")  as remqty, " & _
               "       ifNull(qty, 0) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ")  as qty " & _
               "From serialtrans " & _
               " where LID = '" & EscapeSqlText(lineID) & "' " & _
               "   and isActive = '1' " & _
               "   and fromModule = 'DEL' " & _
               "   and transNo = '" & EscapeSqlText(Trim(mTransNo)) & "' " & _
               "GROUP BY serialNo Order by serialNo, dtAdded"
            Me.btnAddSerialNoPop.Visible = False
            Me.gvSerial.Enabled = False
        End If

        ' The grid's columns follow the query's column order: cell 1 serial, cell 2 expiry, cell 3
        ' remaining, and cell 4 holds the txtSelected box.
        tempSerialData = tempSerialDB.GetSQLQuery(sQuery, Session("dbName"))

        gvSerial.DataSource = tempSerialData
        gvSerial.DataBind()

        ' Each row whose selected qty is above zero is ticked and counted, so reopening the popup
        ' shows the earlier picks and their total.
        Dim totalSelected = 0.0
        For Each gv As GridViewRow In gvSerial.Rows
            If gv.RowType = DataControlRowType.DataRow Then
                Dim selectedQty As String
                selectedQty = TryCast(gv.Cells(4).FindControl("txtSelected"), TextBox).Text

                If CDbl(selectedQty) > 0 Then
                    Dim mySelectBox As CheckBox
                    mySelectBox = TryCast(gv.Cells(0).FindControl("chkRow"), CheckBox)
                    mySelectBox.Checked = True
                    totalSelected += CDbl(selectedQty)
                End If

                Dim qtyBox As TextBox = TryCast(gv.Cells(4).FindControl("txtSelected"), TextBox)


                ' A serial is a single unit, so its qty is fixed at 1. This runs after the total
                ' has been summed, so a box set to 1 here is not counted in lblTotalSelected.
                If UCase(mManageItemBy) = "SERIAL" Then
                    qtyBox.Enabled = False
                    qtyBox.Text = "1"
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    qtyBox.Enabled = True
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(totalSelected, 6)

    End Sub


    ''' <summary>
    ''' Checks every ticked row before anything is written. A bad row stops the save and reopens the
    ''' popup through ShowSerialPop, so the earlier draft picks stay unchanged.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click

        lblSerialPopStat.Text = ""

        Dim totalSelected = 0.0
        For Each gv As GridViewRow In gvSerial.Rows
            If gv.RowType = DataControlRowType.DataRow Then
                Dim chkBox As CheckBox = TryCast(gv.Cells(0).FindControl("chkRow"), CheckBox)

                If chkBox.Checked Then
                    Dim serialNo As String = gv.Cells(1).Text
                    Dim remQty As String = gv.Cells(3).Text
                    Dim selectedQty As String = TryCast(gv.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' A non-numeric entry would make the CDbl comparisons below throw an error, so
                    ' it is rejected first.
                    If Not IsNumeric(selectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & serialNo
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' The check compares against the grid's remaining qty, which is in selling
                    ' units, the same unit as the entered qty.
                    If CDbl(selectedQty) > CDbl(remQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & serialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    totalSelected += CDbl(selectedQty)
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(totalSelected, 6)

        ' The total, rounded to the 6 decimals shown, must equal the required qty. Zero,
        ' over-selection and under-selection each get their own message.
        If totalSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf Math.Round(totalSelected, 6) > Math.Round(CDbl(Me.txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf Math.Round(totalSelected, 6) <> Math.Round(CDbl(Me.txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If
        ' All checks have passed at this point. The user's uncommitted picks for this item and
        ' line are removed first, so saving twice replaces the picks instead of adding duplicates.
        Dim tempSerialData As New DataTable
        Dim tempSerialDB As New BasePage
        Dim sQuery As String = ""

        sQuery = "Delete From serialtrans " & _
                 " Where itemcode = '" & EscapeSqlText(Me.txtItemCodePop.Text) & "' " & _
                 "   and addedByUser = '" & EscapeSqlText(Session("usercd")) & "' " & _
                 "   and isActive = '1' " & _
                 "   and lid = '" & EscapeSqlText(Me.txtItemLineID.Text) & "' " & _
                 "   and fromModule = 'DEL' " & _
                 "   and transNo = '' "

        tempSerialDB.RunSQL(sQuery, Session("dbName"))

        ' Inserts one serialtrans row for each ticked grid row. The quantities are multiplied back
        ' into stock units: with 12 items per unit, remaining 8 and selected 3, qty is stored as
        ' 36 and remQty as (8 - 3) * 12 = 60.
        For Each gv As GridViewRow In gvSerial.Rows
            If gv.RowType = DataControlRowType.DataRow Then
                Dim chkBox As CheckBox = TryCast(gv.Cells(0).FindControl("chkRow"), CheckBox)

                If chkBox.Checked Then
                    Dim serialNo As String = gv.Cells(1).Text
                    Dim expirationDate As Nullable(Of Date)
                    Dim remQty As String
                    ' The grid shows the expiry as mm/dd/yyyy. Text that does not parse as a date,
                    ' such as an empty cell, is stored as SQL null, and a valid date is written as
                    ' yyyy-MM-dd.
                    If IsDate(gv.Cells(2).Text) Then
                        expirationDate = gv.Cells(2).Text
                    Else
                        expirationDate = Nothing
                    End If

                    remQty = gv.Cells(3).Text
                    Dim qty As String = TryCast(gv.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' The remaining qty is what is left after this pick, worked out in the grid's
                    ' selling units and stored, like qty, in inventory units.
                    remQty = remQty - qty

                    sQuery = "Insert Into serialtrans ( " & _
                             "    fromModule, " & _
                             "    transNo, " & _
                             "    itemCode, " & _
                             "    serialNo, " & _
                             "    qty, " & _
                             "    lid, " & _
                             "    remQty, " & _
                             "    expirationdate, " & _
                             "    isActive, " & _
                             "    addedByUser, " & _
                             "    dtAdded " & _
                             "  ) " & _
                             "  Values ( " & _
                             "    'DEL', " & _
                             "    '" & EscapeSqlText(Trim(Session("transNo"))) & "', " & _
                             "    '" & EscapeSqlText(Trim(Me.txtItemCodePop.Text)) & "', " & _
                             "    '" & EscapeSqlText(Trim(serialNo)) & "', " & _
                             "    '" & (qty * Me.txtItemsPerUnitPop.Text) & "', " & _
                             "    '" & EscapeSqlText(Me.txtItemLineID.Text) & "', " & _
                             "    '" & CDbl(remQty) * CDbl(Me.txtItemsPerUnitPop.Text) & "', " & _
                             IIf(IsNothing(expirationDate) = False, "'" & Format(expirationDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                             "    '1', " & _
                             "    '" & EscapeSqlText(Trim(Session("usercd"))) & "', " & _
                             "    now() " & _
                             "  )"

                    tempSerialDB.RunSQL(sQuery, Session("dbName"))
                End If
            End If
        Next

    End Sub

#Region "Search Item"


    ''' <summary>
    ''' Fills gvItemList with up to 20 sales items, sorted by name, whose name, code or manufacturer
    ''' description contains the search text, then opens the search popup.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim poData As New DataTable
        Dim tempDB As New BasePage
        Dim sQuery As String = ""

        ' Backslashes are doubled before escaping because LIKE treats a backslash as its escape
        ' character, so a backslash typed by the user still matches itself. The left join keeps
        ' items that have no manufacturer.
        sQuery = "select itmnme, " & _
                 "       itmcode " & _
                 "From Item i Left Join manufacturer mf on i.firmcode = mf.code" & _
                 " where ( itmnme like '%" & EscapeSqlText(Trim(Me.txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                 "   or mf.description like '%" & EscapeSqlText(Trim(Me.txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                 "   OR itmcode LIKE '%" & EscapeSqlText(Trim(Me.txtSearchItem.Text).Replace("\", "\\")) & "%') " & _
                 "   And ( (i.salesItem = 1) ) Order by itmnme LIMIT 20"

        poData = tempDB.GetSQLQuery(sQuery, Session("dbName"))

        Me.gvItemList.DataSource = poData
        Me.gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Adds each ticked item through AddItem and unticks every row. Then it clears the search text,
    ''' refreshes the item list and hides the loader.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each gv In gvItemList.Rows
            Dim chkBox As CheckBox = TryCast(gv.Cells(0).FindControl("chkRow"), CheckBox)
            ' The grid cell holds HTML-encoded text, so it is decoded to get the raw item code.
            Dim piecode As String = HttpUtility.HtmlDecode(gv.Cells(1).Text)
            If chkBox.Checked Then
                ' Errors are caught for each item, so one failed item shows its message and the
                ' remaining ticked items are still added.
                Try
                    AddItem(piecode)
                Catch ex As Exception
                    ShowPopupMessage(ex.ToString, "")
                End Try

            End If
            chkBox.Checked = False
        Next
        Me.txtSearchItem.Text = ""
        PopulateItems()
        EnableDisableGvList(True)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideLoader();", True)
    End Sub

#End Region
End Class
