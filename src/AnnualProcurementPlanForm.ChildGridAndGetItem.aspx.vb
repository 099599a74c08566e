' Code-behind for the annual procurement plan page that handles editing the plan line grid,
' expanding a line to show its raw-material lines, and copying approved request lines into the
' current user's draft. The enabled state of btnApplyChanges acts as the edit-mode flag:
' btnEditList_Click turns it on together with the grid inputs, and Show_Hide_ChildGrid reads it to
' decide whether child price boxes can be edited. The queries are built as strings, and every
' value that comes from the session or from the page passes through SqlEscape first. Draft lines
' are aProcurementl rows with an empty transno, scoped by the session's branch and user codes.
Imports System.Web.UI.WebControls

Partial Public Class AnnualProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Turns an object into text that can sit inside a single-quoted MySQL literal. CStr gives
    ''' Nothing for a missing session value, and If maps that to an empty string so EscapeString
    ''' always gets a string.
    ''' </summary>
    Private Shared Function SqlEscape(value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(CStr(value), ""))
    End Function

    ''' <summary>
    ''' Switches the page into edit mode. btnApplyChanges.Enabled becomes the flag that later
    ''' child-grid expansions read.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
    End Sub

    ''' <summary>
    ''' Toggles the raw-material panel under a gvList row. The ImageButton's CommandArgument holds
    ''' the state: "Show" means the panel is collapsed, so a click expands it and loads data, while
    ''' "Hide" collapses it. The data is queried again on every expand.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As System.EventArgs)
        Dim imgShowHide As ImageButton = (TryCast(sender, ImageButton))
        Dim row As GridViewRow = (TryCast(imgShowHide.NamingContainer, GridViewRow))
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The row's data key is its BOM ID. A value of "0" means the line has no BOM, so the
            ' panel opens but nothing is loaded or bound.
            Dim mBomID As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvRawmaterials As GridView = (TryCast(row.FindControl("gvRawmaterials"), GridView))

            Dim dt As New DataTable
            Dim SQL As New BasePage
            Dim mQuery As String = ""
            If mBomID<>"0" Then
                ' A missing session value also matches here, because VB compares Nothing as equal
                ' to an empty string. In that case the draft query runs, limited to unsaved lines
                ' for the session's branch and user. Otherwise the lines come from the saved
                ' transaction.
                If Session("transNo") = "" Then
                    mQuery = "select p.serNo, " & _
                                    "        p.itemcd, " & _
                                    "        p.itemnm, " & _
                                    "        p.qty, " & _
                                    "        p.qty as openQty, " & _
                                    "        ifnull(p.UoMCode,'') as UoMCode, " & _
                                    "        format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                    "        format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                    "        ifnull(p.bomID,'0') as bomID, " & _
                                    "        ifnull(p.bomClass,'') as bomClass, " & _
                                    "        p.discount, " & _
                                    "        p.inventoryUoM, " & _
                                    "        p.ItemsPerUnit, " & _
                                    "        p.taxCode, " & _
                                    "        p.taxAmount, " & _
                                    "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                    "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty,  " & _
                                    "        p.lineCurrency, " & _
                                    "        p.currencyCode, " & _
                                    "        p.wrhse, " & _
                                    "        p.lineID " & _
                                    "From AProcurementl p " & _
                                    "Left Join Item I on p.itemcd = I.itmcode " & _
                                    "where p.transno='' " & _
                                    "       and p.lnstatus='' " & _
                                    "       and p.brcode='" & SqlEscape(Session("brcode")) & "'" & _
                                     "       and p.usercd='" & SqlEscape(Session("usercd")) & "' " & _
                                     "       and ifnull(p.bomID,'0') = '" & SqlEscape(mBomID) & "' " & _
                                     "       and ifnull(p.bomClass,'')='RM' " & _
                                    "Order by lineID "
                Else
                    ' The saved-transaction query filters on transno alone, with no branch, user
                    ' or lnstatus condition. Both queries return only lines tagged 'RM' under the
                    ' same BOM ID, ordered by lineID.
                    mQuery = "select p.serNo, " & _
                                    "        p.itemcd, " & _
                                    "        p.itemnm, " & _
                                    "        p.qty, " & _
                                    "        p.qty as openQty, " & _
                                    "        ifnull(p.UoMCode,'') as UoMCode, " & _
                                    "        format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
                                    "        format(ifnull(p.unitPrice,0),6) as uprice, " & _
                                    "        ifnull(p.bomID,'0') as bomID, " & _
                                    "        ifnull(p.bomClass,'') as bomClass, " & _
                                    "        p.discount, " & _
                                    "        p.inventoryUoM, " & _
                                    "        p.ItemsPerUnit, " & _
                                    "        p.taxCode, " & _
                                    "        p.taxAmount, " & _
                                    "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                                    "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty,  " & _
                                    "        p.lineCurrency, " & _
                                    "        p.currencyCode, " & _
                                    "        p.wrhse, " & _
                                    "        p.lineID " & _
                                    "From AProcurementl p " & _
                                    "Left Join Item I on p.itemcd = I.itmcode " & _
                                    "where p.transno='" & SqlEscape(Session("transNo")) & "' " & _
                                     "       and ifnull(p.bomID,'0') = '" & SqlEscape(mBomID) & "' " & _
                                     "       and ifnull(p.bomClass,'')='RM' " & _
                                    "Order by lineID "
                End If

                ' The query result is bound to the child grid, and the BOM ID is kept in its
                ' ToolTip.
                dt = SQL.GetSQLQuery(mQuery, Session("dbName"))

                gvRawmaterials.ToolTip = mBomID
                gvRawmaterials.DataSource = dt
                gvRawmaterials.DataBind()

                ' The footer subtotal sums the lineTotal column, which the query already made the
                ' local or foreign total according to lineCurrency. For example, rows of 100.5 and
                ' 20 give "120.500000" in footer cell 6.
                Dim mTotal As Double = 0

                For Each mRow As Object In dt.Rows
                    mTotal += mRow("lineTotal")
                Next

                ' The footer is written only when there are rows, so an empty BOM shows no
                ' subtotal label.
                If dt.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(mTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                ' Child price boxes follow edit mode. They are editable only after Edit List has
                ' been clicked and btnApplyChanges is still enabled.
                Dim mGvRawmaterials As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                For Each h As GridViewRow In mGvRawmaterials.Rows
                    If h.RowType = DataControlRowType.DataRow Then
                        Dim txtItemPrice As TextBox = DirectCast(h.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txtItemPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next

            End If
        Else
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a trimmed class of "FG" with a positive BOM ID. For example, ("FG ",
    ''' 12) gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Function IsFG(mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Enables or disables the editable controls in every gvList row. Each row template must
    ''' contain all the named controls, or the property assignments fail on Nothing.
    ''' </summary>
    Sub EnableDisableGvList(mEnable As Boolean)
        If mEnable = True Then
            For Each row In gvList.Rows
                Dim txtItemPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim mBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim mBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                Dim cboTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)

                txtItemQty.Enabled = True
                cboTaxCode.Enabled = True
                cboWarehouse.Enabled = True
                txtDiscount.Enabled = True

                ' And evaluates both sides, so CDbl runs on every row and lblBomID must always
                ' hold numeric text. An FG line with a BOM keeps its price locked while its other
                ' fields open. Unlike IsFG, the class text is compared without trimming.
                If mBomClass.Text = "FG" And CDbl(mBomID.Text) > 0 Then
                    txtItemPrice.Enabled = False
                Else
                    txtItemPrice.Enabled = True
                End If

            Next

            ' Column 13 is shown only in edit mode. AddItemLink is hidden in both modes.
            gvList.Columns(13).Visible = True
            AddItemLink.Visible = False
        Else
            For Each row In gvList.Rows
                Dim txtItemPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim cboTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
                txtItemQty.Enabled = False
                txtItemPrice.Enabled = False
                cboTaxCode.Enabled = False
                cboWarehouse.Enabled = False
                txtDiscount.Enabled = False

            Next
            gvList.Columns(13).Visible = False
            AddItemLink.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Copies lines from approved procurement requests for the selected budget year into the
    ''' session user's draft (transno and lnstatus empty). Each copy takes its department from the
    ''' request header and records the insert time. The page then reloads so the grid shows the new
    ''' draft lines.
    ''' </summary>
    Protected Sub btnGetItem_Click(sender As Object, e As EventArgs) Handles btnGetItem.Click
        Dim SQL As New BasePage
        Dim mQuery As String = ""

        ' basedFrom stores the source lineID. The NOT IN check skips any request line already
        ' copied by any user into any plan, so repeat clicks add nothing. aProcurementl rows with a
        ' NULL basedFrom are left out of the subquery, so they do not stop the copy.
        mQuery = "Insert Into aProcurementl ( " & _
        "                               transno, " & _
        "                               brcode, " & _
        "                               usercd, " & _
        "                               serno, " & _
        "                               itemcd, " & _
        "                               itemnm, " & _
        "                               unitprice, " & _
        "                               currencyCode, " & _
        "                               exchangeRate, " & _
        "                               qty, " & _
        "                               lnstatus, " & _
        "                               wrhse, " & _
        "                               UoMCode, " & _
        "                               discount, " & _
        "                               inventoryUOM, " & _
        "                               ItemsPerUnit, " & _
        "                               taxCode, " & _
        "                               taxAmount, " & _
        "                               lineTotalLocal, " & _
        "                               lineCurrency, " & _
        "                               lineTotalForeign," & _
        "                               departmentCode, " & _
        "                               basedFrom," & _
        "                               dtAdded) " & _
        "Select    '', " & _
        "   '" & SqlEscape(Session("brcode")) & "', " & _
        "   '" & SqlEscape(Session("usercd")) & "', " & _
        "   l.serno, " & _
        "   l.itemcd, " & _
        "   l.itemnm, " & _
        "   l.unitprice, " & _
        "   l.currencyCode, " & _
        "   l.exchangeRate, " & _
        "   l.qty, " & _
        "   '', " & _
        "   l.wrhse, " & _
        "   l.UoMCode, " & _
        "   l.discount, " & _
        "   l.inventoryUOM, " & _
        "   l.ItemsPerUnit, " & _
        "   l.taxCode, " & _
        "   l.taxAmount, " & _
        "   l.lineTotalLocal, " & _
        "   l.lineCurrency, " & _
        "   l.lineTotalForeign, " & _
        "   h.departmentCode, " & _
        "   l.lineID, " & _
        "   now() " & _
        "From Procurementl l " & _
        "Left Join Procurementh h on l.transNo=h.transNo " & _
        "Where h.budgetYear = '" & SqlEscape(cboBudgetYear.SelectedValue) & "' " & _
        "   and h.`status` = 'Approved' " & _
        "   and l.lineID not in (Select  basedFrom " & _
        "                       from aProcurementl where basedFrom is not null)  "

        SQL.RunSQL(mQuery, Session("dbName"))
        ' SaveSession is called before the redirect. Response.Redirect ends this request, so any
        ' code placed after it would not run.
        SaveSession()
        ' Redirecting to the same URL reloads the page with a fresh GET. This rebinds the grid
        ' from the database, and refreshing the browser will not repeat the insert post.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

End Class
