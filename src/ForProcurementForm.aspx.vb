' Backs a page that lists items needing procurement. The user picks a main group, an item group, a
' date range and a procurement choice; a search then builds one MySQL-style query from those
' controls and binds its rows to the grid. The dropdowns are filled from the database only on
' first load, each with a blank-valued "All" entry that means no filter. GetPopulateQuery is the
' single source of the SQL, both for the grid and, through Session("query"), for the report window
' opened by Print. Queries run through BasePage.GetSQLQuery against the database named in
' Session("dbName"), and messages appear as a client-side AlertMessage popup.
Imports BeldeTix.VBDBHelper
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ForProcurementForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formats a quantity with the format string held in Session("Q_FormatQty") and returns an
    ''' empty string for non-numeric text, so "abc" yields "".
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim sResult As String = ""
        If IsNumeric(iValue) Then
            ' With a session format such as "{0:N2}" and iValue "1234.5", this gives "1,234.50" in
            ' an invariant-like culture.
            sResult = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
        Return sResult
    End Function
    ''' <summary>
    ''' Same pattern as DisplayQty, but the format comes from Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim sResult As String = ""
        If IsNumeric(iValue) Then
            sResult = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Same pattern, using Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim sResult As String = ""
        If IsNumeric(iValue) Then
            sResult = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
        Return sResult
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Filling the dropdowns only on first load keeps the user's selections across postbacks,
        ' because each Populate method clears and refills its list.
        If Not IsPostBack Then
            PopulateItemGroup()
            PopulateMainGroup()
        End If
    End Sub

    Protected Sub btnClearFilter_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch on every call, so searching and paging both re-run the full
    ''' query.
    ''' </summary>
    Sub PopulateList()
        Try
            Dim bp As New BasePage
            Dim dt As New DataTable

            Dim criteria As String = ""
            criteria = GetPopulateQuery()
            ' An empty string from GetPopulateQuery means date validation failed and a popup is
            ' already shown, so the grid is left untouched.
            If criteria <> "" Then
                dt = bp.GetSQLQuery(criteria, Session("dbName"))
                Me.gvList.DataSource = dt
                Me.gvList.DataBind()
            End If
        Catch ex As Exception
            ' Apostrophes are removed because ShowPopupMessage puts the text inside a
            ' single-quoted JavaScript string.
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        End Try
    End Sub

    Function GetPopulateQuery() As String
        Dim criteria As String = ""
        Dim dbfromdate As String = txtFromDate.Text
        Dim dbtodate As String = txtToDate.Text
        Dim maingroup As String = cboMainGroup.SelectedValue
        Dim itemgroup As String = cboItemGroup.SelectedValue
        Dim ProcurementChoice As String = cboProcurement.SelectedValue
        ' Both dates blank is allowed and means no date filter; only a half-filled range is
        ' rejected.
        If dbfromdate = "" And dbtodate <> "" Then
            ShowPopupMessage("Please input date (From) value", "Date Range Validation")
            Return ""
        End If
        If dbtodate = "" And dbfromdate <> "" Then
            ShowPopupMessage("Please input date (To) value", "Date Range Validation")
            Return ""
        End If
        ' The inner select computes reorderpoint = forecast × leadtime and periodicrequirement =
        ' reorderpoint × orderinterval. The outer select adds forprocurement = reorderpoint +
        ' periodicrequirement − onhand − onorder. With forecast 10, leadtime 2 and orderinterval
        ' 3, that is 20 + 60; with onhand 15 and onorder 5 the result is 60.
        criteria = " Select *,tbl.reorderpoint + tbl.periodicrequirement-tbl.actualinventory - tbl.openpurchaseorder forprocurement from " & _
        "            (                                                                                                                             " & _
        "            Select DATE_FORMAT(mh.dtAdded, '%m/%d/%Y') dtAdded , ml.id ml_id,mg.`name`,ig.shortname,ml.itmcode,i.itmnme,                                                           " & _
        "            ml.purchasinguom, ml.u_apn1, ml.u_apn2, ml.forecast,                                                                          " & _
        "            ml.orderinterval, ml.leadtime, ml.forecast * ml.leadtime reorderpoint,                                                        " & _
        "            i.onhand actualinventory, i.onorder openpurchaseorder, (ml.forecast * ml.leadtime) * ml.orderinterval periodicrequirement     " & _
        "            From q_mch mh                                                                                                                 " & _
        "            Left Join q_maingroup mg on mh.maingroup = mg.`code`                                                                          " & _
        "            Left Join itemgroup ig on mh.itmgroup = ig.`code`                                                                              " & _
        "            inner Join q_mcl ml on mh.id = ml.mch_id                                                                                     " & _
        "            Left Join item i on ml.itmcode = i.itmcode                                                                                    " & _
        "            where mh.inactive = 0    "

        If maingroup <> "" Then
            criteria += "and mh.maingroup = '" & EscapeSqlValue(maingroup) & "' "
        End If

        If itemgroup <> "" Then
            criteria += "and mh.itmgroup = '" & EscapeSqlValue(itemgroup) & "' "
        End If

        ' The checks above guarantee the To date is also set here. Both are read as mm/dd/yyyy
        ' and compared with the date part of dtAdded.
        If dbfromdate <> "" Then
            ' BETWEEN includes both ends, and DATE() drops the time, so a row added at any hour on
            ' the To day is still included.
            criteria += "and DATE(mh.dtAdded) BETWEEN STR_TO_DATE('" & EscapeSqlValue(dbfromdate) & "', '%m/%d/%Y') and  STR_TO_DATE('" & EscapeSqlValue(dbtodate) & "', '%m/%d/%Y') "
        End If

        ' The order by and the closing alias sit inside the derived table, so the outer WHERE
        ' below can refer to computed columns such as reorderpoint by name.
        criteria += " order by ml.id, ml.itmcode  )tbl "

        ' Any choice other than "All" keeps only rows at or below reorder point that still need a
        ' positive quantity; the example above passes, since 15 <= 20 and 60 > 0.
        If ProcurementChoice <> "All" Then
            criteria += " where tbl.actualinventory <= tbl.reorderpoint and  (tbl.reorderpoint + tbl.periodicrequirement-tbl.actualinventory - tbl.openpurchaseorder) >0 "
        End If

        Return criteria
    End Function

    ''' <summary>
    ''' Backslashes are doubled first, then single quotes, so O'Brien\ becomes O''Brien\\ inside the
    ''' quoted SQL literal.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function


    Protected Sub btnsearchPopulate_Click(sender As Object, e As EventArgs)
        PopulateList()
    End Sub

    Sub PopulateItemGroup(Optional ByVal sortExpression As String = Nothing)
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim query As String = ""
        Dim findCriteria As String = ""

        query = "select shortname,code from itemgroup"

        dt = bp.GetSQLQuery(query, Session("dbName"))
        Me.cboItemGroup.Items.Clear()
        ' The "All" entry has an empty value, which GetPopulateQuery treats as no item-group
        ' filter; ClearAll_Click selects it by index 0.
        Me.cboItemGroup.Items.Add(New ListItem("All", ""))
        For Each row In dt.Rows
            Me.cboItemGroup.Items.Add(New ListItem(row("shortname"), row("code")))
        Next

    End Sub

    Private Sub PopulateMainGroup()

        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim query As String = ""
        Dim findCriteria As String = ""

        query = "select code,name from q_maingroup"
        dt = bp.GetSQLQuery(query, Session("dbName"))
        Me.cboMainGroup.Items.Clear()
        ' The blank-valued "All" entry plays the same role for the main-group filter.
        Me.cboMainGroup.Items.Add(New ListItem("All", ""))
        For Each row In dt.Rows
            Me.cboMainGroup.Items.Add(New ListItem(row("name"), row("code")))
        Next

    End Sub

    Protected Sub ClearAll_Click(sender As Object, e As EventArgs)
        Me.cboItemGroup.SelectedIndex = 0
        Me.cboMainGroup.SelectedIndex = 0

        ' Binding Nothing empties the grid without running a query.
        Me.gvList.DataSource = Nothing
        Me.gvList.DataBind()

        Me.txtFromDate.Text = ""
        Me.txtToDate.Text = ""
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index must be set before PopulateList rebinds, because the grid holds no
        ' data across postbacks.
        gvList.PageIndex = e.NewPageIndex
        Me.PopulateList()
    End Sub

    Protected Sub gvlist_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        Me.gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnPrint_Click(sender As Object, e As EventArgs)
        ' Stores the same SQL the grid would use, so the window opened next can read it from the
        ' session; after a failed date check this stores an empty string.
        Session("query") = GetPopulateQuery()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../ForProcurementReportForm.aspx','_blank')", True)

    End Sub

#Region "Script Manager"
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        ' Both arguments go unescaped into single-quoted JavaScript, so callers must strip
        ' apostrophes. Because the key "Alert" is fixed, only the first popup registered in a
        ' request is emitted.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    Public Enum PopupMessageType As Integer
        [Error] = 0
        [Message] = 1
        Warning = 2
        Success = 3
        ValidatePopUp = 4
    End Enum
#End Region
End Class
