' Loads transfer data from MySQL into the inventory transfer page and resets or toggles its input
' controls. PopulateItems reads transfer lines into gvList, either the current user's unsaved
' draft lines (when session transNo is empty) or the lines of a saved transfer. It then totals the
' quantities, flags serial-managed lines and locks the warehouse pickers. ViewData copies the
' header row matching txtTransNo into the form fields, which ClearFields blanks and EnableFields
' toggles. Session brcode, usercd, transNo and dbName must be set before these methods run.
Imports System.Drawing
Imports System.Web.UI
Imports CrystalDecisions.CrystalReports.Engine
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class InventoryTransferForm
    Inherits System.Web.UI.Page

    Public Sub PopulateItems()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mSQL As String = ""


        ' An empty transNo selects draft lines: rows whose transno and lnstatus are blank, limited
        ' to this session's branch and user.
        If Session("transNo") = "" Then

            ' noOfSerial is 0 for items managed by 'None'; otherwise it sums active IT serial rows
            ' for the line. availableQty is the source warehouse's on-hand quantity, or 0 when
            ' itembranch has no row.
            mSQL = "select p.itemcd, " & _
                   "       p.itemnm, " & _
                   "       p.qty, " & _
                   "       p.troutln as lineID, " & _
                   "        ifnull(b.onhand,0) as availableQty," & _
                   "       ifnull(p.uomCode,'') as uomCode, " & _
                   "        ifnull(p.fromwarehouse,'') as fromwarehouse, " & _
                   "       ifnull(p.wrhse,'') as wrhse, " & _
                   "        i.manageItemBy," & _
                   "       (Case i.manageItemBy " & _
                   "           When 'None' then 0 " & _
                   "           Else Ifnull((" & _
                   "                       Select sum(qty) " & _
                   "                        From serialtrans " & _
                   "                         where lid = p.troutln " & _
                   "                               and isActive = '1' " & _
                   "                               and fromModule = 'IT'" & _
                   "                      ),0)" & _
                   "       End) as noOfSerial" & _
                   " From InventoryTransferl p " & _
                   "Left Join Item I on p.itemcd = I.itmcode " & _
                   "Left Outer Join itembranch b " & _
                   "   on i.itmcode=b.itemcode" & _
                   "       and b.brcode = p.brcode" & _
                   "       and b.warehouse = p.fromwarehouse" & _
                   " where p.transno=''" & _
                   "       and p.lnstatus=''" & _
                   "       and p.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'" & _
                   "       and p.usercd='" & MySqlHelper.EscapeString(CStr(Session("usercd")) & "") & "' " & _
                   "Order by p.dtAdded desc "
        Else

            ' For a saved transfer, the serial sum is also restricted to this transNo. Lines are
            ' selected by transno alone, with no branch or user filter.
            mSQL = "select p.itemcd, " & _
                   "       p.itemnm, " & _
                   "       p.qty, " & _
                   "       p.troutln as lineID, " & _
                   "        ifnull(b.onhand,0) as availableQty," & _
                   "       ifnull(p.uomCode,'') as uomCode, " & _
                   "        ifnull(p.fromwarehouse,'') as fromwarehouse, " & _
                   "       ifnull(p.wrhse,'') as wrhse, " & _
                   "        i.manageItemBy," & _
                   "       (Case i.manageItemBy " & _
                   "           When 'None' then 0 " & _
                   "           Else Ifnull((" & _
                   "                       Select sum(qty) " & _
                   "                        From serialtrans " & _
                   "                         where lid = p.troutln " & _
                   "                               and isActive = '1' " & _
                   "                               and fromModule = 'IT'" & _
                   "                               and transNo = '" & MySqlHelper.EscapeString(Trim(Session("transNo"))) & "'" & _
                   "                      ),0)" & _
                   "       End) as noOfSerial" & _
                   " From InventoryTransferl p " & _
                   "Left Join Item I on p.itemcd = I.itmcode " & _
                   "Left Outer Join itembranch b " & _
                   "   on i.itmcode=b.itemcode" & _
                   "       and b.brcode = p.brcode" & _
                   "       and b.warehouse = p.fromwarehouse" & _
                   " where p.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo")) & "") & "' " & _
                   "Order by p.dtAdded desc "
        End If

        dt = bp.GetSQLQuery(mSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

        Dim tqty As Double = 0
        Dim ctr As Integer = 0
        ' ctr indexes gvList.Rows in step with dt.Rows, because the grid was bound to dt just
        ' above.
        For Each r In dt.Rows
            tqty = tqty + CDbl(r("qty"))
            ' Every row overwrites both warehouse selections, so the last row read decides them.
            ' With the descending dtAdded order, that is the oldest line.
            cboFromWarehouse.SelectedValue = r("fromwarehouse")
            cboToWarehouse.SelectedValue = r("wrhse")

            'SERIAL CHECK
            If UCase(r("manageItemBy")) <> "NONE" Then
                ' A qty of 5 with 3 serials gives light yellow, and 5 with 5 gives white. Rows for
                ' items not managed by serial keep the grid's own color.
                If CDbl(r("qty")) <> CDbl(r("noOfSerial")) Then
                    gvList.Rows(ctr).BackColor = Color.LightYellow
                Else
                    gvList.Rows(ctr).BackColor = Color.White
                End If
            End If
            ctr = ctr + 1

        Next
        ' The total always shows six decimals, so 2.5 plus 1 displays as 3.500000.
        lblTotalQty.Text = FormatNumber(tqty, 6)

        ' With no rows, the warehouse pickers keep whatever Enabled state they already had.
        If dt.Rows.Count > 0 Then
            cboFromWarehouse.Enabled = False
            cboToWarehouse.Enabled = False
        End If

        'For new trans
        If Session("transNo") = "" Then
            ' Columns are addressed by index, so reordering the grid's columns changes which ones
            ' these lines show or hide. Column 6 is hidden in both branches.
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = False
            btnAddItem.Visible = True

            EnableDisableGvList(True)

        Else
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            btnAddItem.Visible = False

            EnableDisableGvList(False)

        End If

        ' ListBox1 is emptied on every refresh of the lines.
        ListBox1.Items.Clear()


    End Sub


    Public Sub ViewData()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""


        ' The header is looked up by the trimmed text of txtTransNo, not by session transNo.
        mSQL = "select transno, " & _
               "       brcode," & _
               "       status," & _
               "       transDate," & _
               "       tobrncd," & _
               "       tobrnnm," & _
               "       remarks," & _
               "       ttlqty," & _
               "       nobox," & _
               "       documentDate," & _
               "       ifnull(fromwarehouse,'') as fromwarehouse," & _
               "       ifnull(towarehouse,'') as towarehouse," & _
               "       prfNo" & _
               " From InventoryTransferh" & _
               " Where transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        dt = bp.GetSQLQuery(mSQL, Session("dbName"))

        ' Only the first matching header row is used. If no row matches, every field keeps its
        ' previous value.
        For Each r In dt.Rows
            cboFromWarehouse.SelectedValue = r("fromwarehouse")
            cboToWarehouse.SelectedValue = r("towarehouse")
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = r("remarks")
            ' These assignments take the column values as they are, with no null check. Only
            ' documentDate is checked for DBNull, and when it is null txtDocumentDate is left
            ' unchanged.
            txtNoofBox.Text = r("nobox")
            txtPrfNo.Text = r("prfNo")
            If Not IsDBNull(r("documentDate")) Then
                txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            End If
            Exit For
        Next

    End Sub


    ''' <summary>
    ''' Setting SelectedIndex to 0 requires each warehouse list to hold at least one item.
    ''' </summary>
    Public Sub ClearFields()
        txtTransNo.Text = ""
        txtTransDate.Text = ""

        cboFromWarehouse.SelectedIndex = 0
        cboToWarehouse.SelectedIndex = 0

        txtDocumentDate.Text = ""
        txtRemarks.Text = ""
        lblTotalQty.Text = "0"
        txtNoofBox.Text = "0"
        lblStatus.Text = ""
        txtPrfNo.Text = ""
        txtItemSerialNo.Text = ""
    End Sub


    ''' <summary>
    ''' txtTransNo is not touched here. A later PopulateItems call with lines present disables the
    ''' warehouse pickers again, whatever this method set.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable

        cboFromWarehouse.Enabled = mEnable
        cboToWarehouse.Enabled = mEnable

        txtDocumentDate.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtNoofBox.Enabled = mEnable
        txtPrfNo.Enabled = mEnable
    End Sub


End Class
