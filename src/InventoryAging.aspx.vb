Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess

''' <summary>
''' Lists serial-tracked inventory for the session's branch along with how many days each serial has
''' been held. The list can be narrowed by warehouse and item group, both chosen from dropdowns.
''' Page_Load fills the dropdowns, but the grid is filled only by PopulateList. PopulateList runs on
''' the Ok button, a header sort, or a page change. The last sort column and its direction are kept
''' in ViewState so later rebinds keep the same order. Print and row selection pass their state
''' through Session to other pages.
''' </summary>
Public Class InventoryAging
    Inherits System.Web.UI.Page

    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            ' Session("Q_FormatQty") holds a composite format pattern. With a pattern such as
            ' "{0:N2}", "1234.5" becomes "1,234.50". Non-numeric text returns "".
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response here, so the label code below runs only for a logged-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblText As Label = New Label
        lblText = CType(Page.Master.FindControl("lblName"), Label)
        lblText.Text = Session("usernm")

        lblText = CType(Page.Master.FindControl("lblBranch"), Label)
        lblText.Text = Session("brnme")

        lblText = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblText.Text = Session("departmentName")

        lblText = CType(Page.Master.FindControl("lblModule"), Label)
        lblText.Text = mTitle
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A DropDownList's Text is its selected value. It is "" both before the list is filled and
        ' when "All" is selected, so in either case the list is rebuilt and the selection resets
        ' to "All". Any other selection survives postbacks.
        If cboWarehouse.Text = "" Then
            PopulateWarehouse()
        End If

        If cboItemgroup.Text = "" Then
            PopulateItemGroup()
        End If

    End Sub

    Private Property SortDirection() As String
        Get
            ' The direction defaults to "ASC" until a sort has stored a value in ViewState.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' The column is saved so paging and the Ok button can re-sort by it later.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim filter As String = ""

        ' Age is the whole number of days between dtAdded and now. dtAdded is returned as
        ' formatted text, not as a date. The branch comes from Session("brcode").
        strSQL = " Select  b.itmnme," &
           "            e.qty," &
           "            f.description," &
           "            a.serialNo," &
           "            d.warehouseName," &
           "            DATE_FORMAT(a.dtAdded,'%M %d, %Y') as dtAdded," &
           "            FLOOR(TIMESTAMPDIFF(Day, a.dtAdded, Now())) As Age" &
           " From serialtrans a" &
           " Left Join item b on a.itemCode = b.itmcode" &
           " Left Join itembranch c on a.itemCode = c.itemCode" &
           " Left Join warehouse d on c.warehouse = d.warehouseCode" &
           " Left Join grpol e ON e.itemcd = a.itemCode" &
           " Left Join itemgroup f ON f.code = b.itmsgrpcod" &
           "           WHERE e.qty Is Not null" &
           "            and c.brcode = '" & Session("brcode") & "' "

        If cboWarehouse.Text = "" Then
        Else
            ' Backslashes are doubled before quotes so that a backslash in the input cannot escape
            ' the closing quote.
            strSQL = strSQL & "And c.warehouse = '" & Replace(Replace(cboWarehouse.Text, "\", "\\"), "'", "''") & "' "
        End If

        If cboItemgroup.Text = "" Then
        Else
            strSQL = strSQL & "And b.itmsgrpcod = '" & Replace(Replace(cboItemgroup.Text, "\", "\\"), "'", "''") & "' "
        End If

        ' Grouping by serialNo gives one row per serial. The default order is youngest stock
        ' first.
        strSQL = strSQL & "Group BY a.serialNo ORDER BY Age "

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            ' Each header click flips the direction, whichever column was clicked. The first click
            ' reads the default "ASC" and stores "DESC", so the first sort is descending.
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            dataView.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The text of the second grid cell becomes the transNo handed to the transfer form.
        Dim mTransno As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = mTransno
        Response.Redirect("InventoryTransferForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' An empty transNo is what the transfer form receives when it is opened from this button.
        Session("transNo") = ""
        Response.Redirect("InventoryTransferForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' No sort expression is passed, so the saved order is kept and not flipped.
        PopulateList()
    End Sub


    Protected Sub btnOk_click(sender As Object, e As EventArgs) Handles btnOk.Click
        PopulateList()
    End Sub

    Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim filter As String = ""
        Dim dtList As New DataTable

        ' The warehouse list is restricted only when both the global and the user flags are "Y".
        ' It is then limited to warehouses in active control entries for the logged-in user name.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            filter = "   and warehousecode in (SELECT l.whsecode" &
                        "                        FROM warehousecontroll l " &
                        "                        Left Join warehousecontrolh h on l.code=h.code" &
                        "                         Where h.isActive = 1 " &
                        "                         and h.username = '" & Replace(CType(Session("usernm"), String), "'", "''") & "') "
        End If
        ' Warehouses whose name contains "variance" are excluded, and main warehouses are listed
        ' first.
        strSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1    and (not warehousename like '%variance%' ) " & filter & "Order by isMain desc, warehouseCode "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        ' The "All" entry has the value "", which PopulateList reads as no warehouse filter.
        cboWarehouse.Items.Add(New ListItem("All", ""))

        For Each r In dt.Rows
            cboWarehouse.Items.Add(New ListItem(r("warehouseName"), r("warehouseCode")))
        Next
    End Sub


    Sub PopulateItemGroup()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim dtList As New DataTable
        strSQL = "Select code,description from itemgroup where isActive = '1'"
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        cboItemgroup.Items.Clear()
        cboItemgroup.Items.Add(New ListItem("All", ""))

        For Each r In dt.Rows
            cboItemgroup.Items.Add(New ListItem(r("description"), r("code")))
        Next
    End Sub

    Protected Sub btnPrint_Click(sender As Object, e As EventArgs)
        ' The current selections are passed through Session for the report page to read.
        Session("vwarehouse") = cboWarehouse.Text
        Session("vitemgrp") = cboItemgroup.Text

        Dim sScript = "window.open('../Reports/InventoryAgingReport.aspx','_blank')"
        ' Registering the script through ScriptManager lets the new window open after both full
        ' and partial postbacks.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", sScript, True)

    End Sub
End Class
