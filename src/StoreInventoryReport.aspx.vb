' A web page that lists stock on hand per item, serial number and warehouse as of a chosen date.
' The user searches items in a popup, where btnSearch fills gvList and choosing a row copies its
' code and name into the item boxes, then picks a warehouse. btnsearchPopulate then builds a
' filtered SQL query, binds the result to gvlist2 and locks the date and warehouse inputs until
' ClearAll releases them. Paging and sorting rerun the same query from the current control values,
' and printing hands those filters to a separate report page through session keys.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports VB = Microsoft.VisualBasic
Imports VBDBHelper
Imports QCore.DBHelper
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.DataTableExtensions
Imports System.Data.SqlClient
Imports BeldeTix.ClassModule

Public Class StoreInventoryReport
    Inherits System.Web.UI.Page

    Protected WithEvents txtFromDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtItemName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents A2 As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents cboWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnsearchPopulate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ClearAll As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvlist2 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCustomer As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing or blank user code sends the visitor to the login page; Redirect with one
        ' argument ends the request, so the code below does not run for them.
        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../../LoginForm.aspx")
        End If

        If Not IsPostBack Then
            ' This runs only on first load, so a date typed by the user is not overwritten on
            ' later postbacks.
            txtFromDate.Text = CDate(Date.Now.ToString).ToString("yyyy/MM/dd")
            PopulateWarehouse()
        End If
    End Sub

    Protected Sub btnClearFilter_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so text can sit inside a single-quoted SQL literal;
    ''' for example O'Ne\l becomes O''Ne\\l, and Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlEscape(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    Protected Sub btnSearch_Click(sender As Object, e As System.EventArgs) Handles btnSearch.Click
        Dim udtDB As New DataTable
        Dim gVar As New BasePage
        Dim mySQL As String = ""

        ' Matches the text as a substring of either the name or the code and caps the result at 20
        ' rows; backslashes are doubled before SqlEscape doubles them again, so one typed
        ' backslash becomes four characters.
        mySQL = "SELECT itmnme,        itmcode FROM item" _
            & " WHERE itmnme LIKE '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%' OR itmcode LIKE '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%' LIMIT 20"


        udtDB = gVar.GetSQLQuery(mySQL, Session("dbName"))

        gvList.DataSource = udtDB
        gvList.DataBind()
        ' The list is rebuilt here; its current selection is kept when it still exists.
        Dim whSel As String = cboWarehouse.SelectedValue
        PopulateWarehouse()
        If cboWarehouse.Items.FindByValue(whSel) IsNot Nothing Then cboWarehouse.SelectedValue = whSel
        ' Reopens the search popup on the client so the fresh results are visible after the
        ' postback.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer()", True)
    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cell 0 is taken as the code and cell 1 as the name; the name is HTML-decoded so
        ' characters such as & show as typed in the text box.
        Dim cusCode As String = gvList.SelectedRow.Cells(0).Text
        Dim cusName As String = System.Web.HttpUtility.HtmlDecode(gvList.SelectedRow.Cells(1).Text)

        txtItemName.Text = cusName
        txtItemCode.Text = cusCode

        Dim gVar As New BasePage
        Dim udtDB1 As New DataTable
        Dim udtDB2 As New DataTable
        Dim mySQL As String = ""

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole list from the current control values on each call, so paging and sorting
    ''' depend on those controls staying unchanged between postbacks.
    ''' </summary>
    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim itemCode As String = txtItemCode.Text
        Dim fromDate As String = txtFromDate.Text

        Dim gVar As New BasePage
        Dim udtDB As New DataTable
        Dim mySQL As String = ""

        ' Serialised rows show the remaining serial quantity from osri, limited to remQty > 0;
        ' rows with no serial match show the branch on-hand quantity.
        mySQL = " Select A.transno, A.itemcode, A.itemname," _
                & " CASE WHEN c.serialno Is null THEN D.onhand " _
                    & "ELSE remQty END as endQty, C.serialNo, B.warehouseName, a.dtAdded " _
                & "FROM  itembranch D Left Join" & vbTab & "inventorymovement A ON A.itemcode = D.itemCode AND A.warehouseCOde = D.warehouse " _
            & "Inner Join warehouse B ON A.warehouseCode = B.warehouseCode " _
                & "Left Join osri C ON C.itemcode=A.itemcode And C.warehouseCode = A.warehouseCode And remQty > 0 And A.itemcode = C.itemCode " _
                & "WHERE A.id Is Not NULL "

        ' The date is an as-of date: movements up to the end of that day count; a blank date lists all.
        If Trim(fromDate) <> "" Then mySQL += "And DATE(A.dtAdded) <= '" & SqlEscape(fromDate) & "' "

        ' Only the literal All skips the item filter; any other value, including an empty box,
        ' filters on that exact code.
        If itemCode <> "All" Then
            mySQL += "And A.itemCode = '" & SqlEscape(itemCode) & "' "
        End If

        ' A DropDownList's Text is its selected value, so this compares against the lowercase all
        ' value of the first item added by PopulateWarehouse.
        If cboWarehouse.Text <> "all" Then
            mySQL += "AND A.warehouseCode = '" & SqlEscape(cboWarehouse.SelectedValue) & "' "
        End If
        ' Keeps movements from four module codes only and branches with positive on-hand, giving
        ' one row per item, serial and warehouse combination.
        mySQL += "And A.fromModule IN ('TI','GR', 'IT', 'GRPO') And d.onHand > 0 " _
               & "GROUP BY A.itemcode,C.serialNo, A.warehouseCode ORDER BY A.itemcode,A.dtAdded;"

        udtDB = gVar.GetSQLQuery(mySQL, Session("dbName"))
        If Not sortExpression Is Nothing Then
            Dim dv As DataView = udtDB.AsDataView()

            ' The stored direction flips before each sort: with nothing stored the getter gives
            ' ASC, so the first sort is DESC, the next ASC, and so on for any column.
            Me.SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            gvlist2.DataSource = dv

        Else
            gvlist2.DataSource = udtDB

        End If
        gvlist2.DataBind()

    End Sub

    Protected Sub btnsearchPopulate_Click(sender As Object, e As EventArgs)
        ' The date, warehouse and search anchor are locked after listing so that paging and
        ' sorting, which rerun the query from these controls, keep the same filters.
        PopulateList()
        txtFromDate.Enabled = False
        A2.Visible = False
        cboWarehouse.Enabled = False


    End Sub

    ''' <summary>
    ''' Clears and refills the dropdown with an All entry valued all, then one entry per warehouse
    ''' with its name shown and its code as value; any earlier selection is lost unless the caller
    ''' restores it, as btnSearch does.
    ''' </summary>
    Public Sub PopulateWarehouse(Optional ByVal sortExpression As String = Nothing)
        Dim gVar As New BasePage
        Dim udtDB As New DataTable
        Dim mySQL As String = ""
        Dim value1 As String = ""

        mySQL = "select warehouseName, warehouseCode FROM warehouse"

        udtDB = gVar.GetSQLQuery(mySQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        cboWarehouse.Items.Add(New ListItem("All", "all"))
        For Each row In udtDB.Rows

            cboWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))

        Next

    End Sub


    ''' <summary>
    ''' Resets the filters to today's date and item All, clears the result grid by binding Nothing,
    ''' and reloads the warehouse list.
    ''' </summary>
    Protected Sub ClearAll_Click(sender As Object, e As EventArgs)
        A2.Visible = True
        cboWarehouse.Enabled = True

        gvlist2.DataSource = Nothing
        gvlist2.DataBind()
        txtFromDate.Text = CDate(Date.Now.ToString).ToString("yyyy/MM/dd")
        txtItemCode.Text = "All"
        PopulateWarehouse()

    End Sub

    Protected Sub gvlist2_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index is set before rebinding, and PopulateList is called without a sort
        ' expression, so rows come in the query's own ORDER BY.
        gvlist2.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnPrint_Click(sender As Object, e As EventArgs)
        ' The current date, item code and selected warehouse value are passed to the report page
        ' under these session keys.
        Session("txtFromDate") = txtFromDate.Text
        Session("vitmcd") = txtItemCode.Text
        Session("vwrhse") = cboWarehouse.Text

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../StoreReportInventory.aspx','_blank')", True)
    End Sub

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub
    ''' <summary>
    ''' The direction is kept in ViewState so it survives postbacks; it reads as ASC until a value
    ''' has been stored.
    ''' </summary>
    Private Property SortDirection As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set
            ViewState("SortDirection") = Value
        End Set

    End Property

End Class
