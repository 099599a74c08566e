' Lets a signed-in user view and edit one item's prices in one branch across every active price
' list. On first load it fills the branch and item dropdowns and binds an empty grid. Display
' binds the grid for the chosen pair, Edit unlocks the grid and locks the selectors, and Save
' walks the grid rows, works out each marked-up price and updates or inserts a prclst row. Two
' shared web methods answer name-prefix lookups with "name||code" strings. Button visibility and
' Enabled flags carry the page's mode between postbacks, so each handler sets them as a group.
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Class ItemPriceListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Only ValidatePopUp changes what ShowPopupMessage does; the other values all take the same
    ''' path.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    ''' <summary>
    ''' Init runs before Load and every click handler, so the login check and master-page labels are
    ''' settled first.
    ''' </summary>
    Private Sub ItemPriceListForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Item Price Management")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request fills the controls; later postbacks rebind only through the
        ' handlers below.
        If Not IsPostBack Then

            btnAddNew.Visible = True
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = False
            btnCancel.Visible = True

            ' PopulateItem filters on txtItem, which is empty here, so up to 1000 active sales
            ' items are listed.
            PopulateBranch()
            PopulateItem()
            PopulateList("", "")
        End If
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' Leaves without saving anything typed into the grid.
        Response.Redirect("~/default.aspx")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)

        ' A missing user code sends the visitor to login, and Redirect ends the response, so the
        ' label code below is not reached.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' The master page must hold labels with these four IDs, filled from session values set at
        ' login.
        Dim lblName As New Label
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")

        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")

        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle


    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string so callers can concatenate, then escapes quotes and
    ''' backslashes for use inside a single-quoted MySQL literal.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' ValidatePopUp makes btnOk2 the extender's OK control; every other type uses btnOk, and only
    ''' the chosen button is visible.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional messageType As PopupMessageType = PopupMessageType.Message)
        If messageType = PopupMessageType.ValidatePopUp Then
            mpeMessagePopup.OkControlID = "btnOk2"
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            mpeMessagePopup.OkControlID = "btnOk"
            btnOk.Visible = True
            btnOk2.Visible = False
        End If
        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message

        mpeMessagePopup.Show()

    End Sub

    ''' <summary>
    ''' Shared, so it has no page instance and reads the database name through
    ''' HttpContext.Current.Session.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function SearchItem(ByVal prefix As String) As String()
        Dim bpg As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim MList As New List(Of String)()

        ' Backslashes are doubled before escaping because LIKE treats a backslash as its escape
        ' character: "a\b" becomes "a\\b", is escaped to "a\\\\b", the string literal yields
        ' "a\\b", and LIKE then matches a literal "a\b".
        strSQL = "Select distinct " & _
                     "   i.itmcode as itemCode, " & _
                     "   /*i.stockcode as stockcode,*/ " & _
                     "   i.itmnme as itemName" & _
                     " from item i" & _
                     " where i.itmnme like '" & EscapeSql(Replace(prefix, "\", "\\")) & "%'" & _
                     "order by itemName "

        dt = bpg.GetSQLQuery(strSQL, HttpContext.Current.Session("dbName"))

        For Each dr In dt.Rows
            ' Each entry is "name||code", so a caller can split on "||" as long as neither value
            ' contains it.
            MList.Add(String.Format("{0}||{1}", dr("itemName").ToString(), dr("itemCode").ToString()))
        Next

        Return MList.ToArray()
    End Function

    ''' <summary>
    ''' Same pattern as SearchItem, over branch names, returning "brnme||brcode".
    ''' </summary>
    <WebMethod()> _
    Public Shared Function SearchBranch(ByVal prefix As String) As String()
        Dim bpg As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim MList As New List(Of String)()

        strSQL = "Select distinct " & _
                     "   i.brcode as brcode, " & _
                     "   i.brnme as brnme" & _
                     " from Branch i" & _
                     " where i.brnme like '" & EscapeSql(Replace(prefix, "\", "\\")) & "%'" & _
                     "order by brnme "

        dt = bpg.GetSQLQuery(strSQL, HttpContext.Current.Session("dbName"))

        For Each dr In dt.Rows
            MList.Add(String.Format("{0}||{1}", dr("brnme").ToString(), dr("brcode").ToString()))
        Next

        Return MList.ToArray()
    End Function

    ''' <summary>
    ''' Reads the dropdowns, not the text boxes or hidden fields, so the grid matches whatever is
    ''' selected there.
    ''' </summary>
    Protected Sub btnDisplay_Click(sender As Object, e As EventArgs) Handles btnDisplay.Click
        Dim itemcode As String = cboItem.SelectedValue
        Dim branchcode As String = cboWarehouse.SelectedValue

        ' If both dropdowns are empty the placeholder grid is shown; if only one is, the real
        ' query runs with an empty code for the other.
        PopulateList(itemcode, branchcode)

        ' The grid stays read-only until Edit is pressed, and Edit is offered only now that an
        ' item and branch are chosen.
        gvList.Enabled = False
        btnAddNew.Visible = True
        btnEdit.Visible = True
        btnSave.Visible = False
    End Sub

    ''' <summary>
    ''' Lists every branch sorted by name, with the name as text and the code as value.
    ''' </summary>
    Sub PopulateBranch()
        Dim datcom As New DataTable
        Dim bpg As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim m As String = ""

        strSQL = "select brcode,brnme " &
                 "from branch " &
                 "Order by brnme "

        datcom = bpg.GetSQLQuery(strSQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        For Each dr In datcom.Rows

            cboWarehouse.Items.Add(New ListItem(dr("brnme"), dr("brcode")))
        Next

    End Sub

    ''' <summary>
    ''' Lists active sales items whose name or code starts with the txtItem text, capped at 1000
    ''' rows by LIMIT.
    ''' </summary>
    Sub PopulateItem()
        Dim datcom As New DataTable
        Dim bpg As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim m As String = ""

        strSQL = "select itmcode,itmnme " &
                 "from Item " &
                 "where isactive=1 " &
                 "   and salesItem = 1 " &
                 "   and (itmnme like '" & EscapeSql(Trim(txtItem.Text).Replace("\", "\\")) & "%' " &
                 "or itmcode like '" & EscapeSql(Trim(txtItem.Text).Replace("\", "\\")) & "%' ) " &
                 "Order by itmnme Limit 1000 "

        datcom = bpg.GetSQLQuery(strSQL, Session("dbName"))

        cboItem.Items.Clear()
        For Each dr In datcom.Rows

            cboItem.Items.Add(New ListItem(dr("itmnme"), dr("itmcode")))
        Next
    End Sub

    ''' <summary>
    ''' Binds one of three result sets: a placeholder when both codes are blank, the joined prices
    ''' for the pair, or the bare active lists when the join returns nothing.
    ''' </summary>
    Sub PopulateList(ByVal mItemcode As String, ByVal mBranchcode As String)

        Dim bpg As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        If mItemcode = "" And mBranchcode = "" Then

            ' The column names match the other two queries, so the grid binds the same way even
            ' when this returns no rows.
            strSQL = "select '' as ID," & _
                    "         '' as pricelist," & _
                    "         '' as oldprice," & _
                    "         '' as mrkuppercent," & _
                    "         '' as price," & _
                    "         '' as dtEfFrom," & _
                    "         '' as dtEfTo," & _
                    "         '' as specialprice " & _
                    "From prclst P " & _
                    "Where itemcode=''" & _
                    "     and brcode = '' "
        Else
            ' Item and branch sit in the ON clause so the left join keeps every active list and
            ' leaves its price columns NULL where no prclst row exists. Dates are cast to date and
            ' then char, giving the grid date text with no time part.
            strSQL = "select p.id,p.listname pricelist,p1.oldprice,p1.mrkuppercent,                           p1.price,cast(CAST(p1.dtEfFrom as date) as char) AS dtEfFrom ,  cast(CAST(p1.dtEfTo as date) as char) AS dtEfTo,p1.specialprice  " &
                     "from pricelist p " &
                     " left Join prclst p1 on p.listname = p1.listname and p1.itemcode =  '" & EscapeSql(mItemcode) & "' And p1.brcode ='" & EscapeSql(mBranchcode) & "' " &
                     "                                     where p.isactive = 1           " &
                     "                                                         order by p.id; "

            dt = bpg.GetSQLQuery(strSQL, Session("dbName"))

            ' Every active price list is shown with its saved prices, or blank values where none
            ' exist yet so new prices can be typed in. The query at the end runs only when no
            ' price list is active.
            If dt.Rows.Count > 0 Then
                gvList.DataSource = dt
                gvList.DataBind()
                Exit Sub
            Else
                strSQL = "select id,listname as pricelist,'' as oldprice,'' as mrkuppercent,'' as price,'' dtEfFrom,'' dtEfTo,'' specialprice from pricelist where isactive = 1 order by id"
            End If
        End If
        ' Reached only by the placeholder query or the fallback, because the joined branch binds
        ' and exits on its own.
        dt = bpg.GetSQLQuery(strSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' Locking the selectors keeps the item and branch that Save reads equal to the ones the grid
    ''' was loaded for.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click

        gvList.Enabled = True
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False

        txtBranch.Enabled = False
        txtItem.Enabled = False
        btnDisplay.Enabled = False
        cboWarehouse.Enabled = False
        cboItem.Enabled = False

    End Sub

    ''' <summary>
    ''' Each row is saved as soon as it is processed, so a later row that stops the loop leaves the
    ''' earlier rows already written.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        For Each row As GridViewRow In gvList.Rows

            '            UPDATE IN PRCLST
            Dim itmcode As String = cboItem.SelectedValue
            Dim brcode As String = cboWarehouse.SelectedValue
            Dim txtPrice As TextBox = DirectCast(row.FindControl("txtPrice"), TextBox)
            Dim txtMrkuppercent As TextBox = DirectCast(row.FindControl("txtMrkuppercent"), TextBox)
            Dim txtMrkupprice As TextBox = DirectCast(row.FindControl("txtMrkupprice"), TextBox)
            Dim txtDtFrom As TextBox = DirectCast(row.FindControl("txtDtFrom"), TextBox)
            Dim txtDtTo As TextBox = DirectCast(row.FindControl("txtDtTo"), TextBox)
            Dim txtspecialprice As TextBox = DirectCast(row.FindControl("txtSpecialprice"), TextBox)

            Dim OldPrice As String = txtPrice.Text
            Dim percent As String = txtMrkuppercent.Text
            Dim specprice As String = txtspecialprice.Text
            Dim nPrice As Double = 0.0
            Dim nOldprice As Double = 0.0
            Dim nMark As Double = 0.0
            Dim nspecprice As Double = 0.0
            Dim efFr As String = txtDtFrom.Text
            Dim efTo As String = txtDtTo.Text
            ' Read from cell text, so the id and list-name columns must render their values as
            ' plain text.
            Dim plist As String = row.Cells(1).Text
            Dim pid As String = row.Cells(0).Text

            '// Price percentage
            If IsNumeric(percent) Then
                nMark = CDbl(percent)
            Else
                nMark = 0
            End If

            '// new price
            If IsNumeric(OldPrice) Then
                ' txtPrice holds the base price: a base of 200 with markup 15 gives 200 * 1.15 =
                ' 230, and 200 is stored as oldprice.
                nPrice = CDbl(OldPrice) * (1 + (nMark / 100))
                nOldprice = CDbl(OldPrice)
            Else
                nPrice = 0
                nOldprice = 0
            End If

            If IsNumeric(specprice) Then
                nspecprice = CDbl(specprice)
            Else
                nspecprice = 0
            End If

            ' A blank date becomes an unquoted SQL null; any other text is quoted and left to
            ' MySQL to read as a date.
            If txtDtFrom.Text.Trim = "" Then
                efFr = "null"
            Else
                efFr = "'" & EscapeSql(txtDtFrom.Text.Trim) & "'"
            End If

            If txtDtTo.Text.Trim = "" Then
                efTo = "null"
            Else
                efTo = "'" & EscapeSql(txtDtTo.Text.Trim) & "'"
            End If


            ' A special price above 0 needs both dates. The loop exits before the mode is reset,
            ' so the grid stays editable for correction.
            If nspecprice > 0 And (efFr = "null" Or efTo = "null") Then
                ShowPopupMessage("Special Price Detected", "Effectivity Date Required", PopupMessageType.Message)
                Exit Sub
            End If

            ' Shows the computed price in the row once the page comes back.
            txtMrkupprice.Text = nPrice.ToString

            Dim bpg As New BasePage
            Dim dt As New DataTable
            Dim strSQL As String = ""
            ' A row for this item, list name and branch decides between update and insert.
            strSQL = "Select * " & _
                     "From prclst P " & _
                     "Where itemcode='" & EscapeSql(itmcode) & "'" & _
                     "     and listname='" & EscapeSql(plist) & "'" & _
                     "     and brcode='" & EscapeSql(brcode) & "' "

            dt = bpg.GetSQLQuery(strSQL, Session("dbName"))

            If dt.Rows.Count > 0 Then
                ' Rewrites every prclst row matching the same three keys with the new prices and
                ' dates.
                strSQL = "Update prclst " & _
                     "set  " & _
                     "price = '" & nPrice & "', " & _
                     " mrkuppercent = '" & nMark & "', " & _
                     " oldprice = '" & nOldprice & "', " & _
                     "specialprice = '" & nspecprice & "', " & _
                     "dtEfFrom = " & efFr & ", " & _
                     " dtEfTo = " & efTo & " " & _
                     "Where itemcode='" & EscapeSql(itmcode) & "'" & _
                     "     and listname='" & EscapeSql(plist) & "'" & _
                     "     and brcode='" & EscapeSql(brcode) & "' "

                bpg.RunSQL(strSQL, Session("dbName"))

            Else
                ' The grid's id column goes into pricelist and the list name into listName.
                strSQL = "Insert Into prclst (" & _
                         "   itemcode," & _
                         "   pricelist," & _
                         "   listName," & _
                         "   price," & _
                         "   brcode," & _
                         "   mrkuppercent," & _
                         "   oldprice," & _
                         "   specialprice," & _
                         "   dtEfFrom," & _
                         "   dtEfTo" & _
                         " ) values (" & _
                         "   '" & EscapeSql(itmcode) & "'," & _
                         "   '" & EscapeSql(pid) & "'," & _
                         "   '" & EscapeSql(plist) & "'," & _
                         "   '" & nPrice & "'," & _
                         "   '" & EscapeSql(brcode) & "',  " & _
                         "  '" & nMark & "',  " & _
                         "  '" & nOldprice & "', " & _
                         "  '" & nspecprice & "', " & _
                         "  " & efFr & ", " & _
                         "  " & efTo & " " & _
                         ")"

                bpg.RunSQL(strSQL, Session("dbName"))

            End If

        Next

        ' Back to view mode, reached only when every row passed the special-price check.
        gvList.Enabled = False
        btnEdit.Visible = True
        btnSave.Visible = False

        txtItem.Enabled = True
        txtBranch.Enabled = True
        btnDisplay.Enabled = True
        btnAddNew.Visible = True
        cboWarehouse.Enabled = True
        cboItem.Enabled = True
    End Sub

    ''' <summary>
    ''' Resets the page to its first-load state: selectors unlocked, search text and hidden ids
    ''' cleared, Edit and Save hidden, placeholder grid bound.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click

        txtBranch.Enabled = True
        txtItem.Enabled = True
        btnDisplay.Enabled = True
        cboWarehouse.Enabled = True
        cboItem.Enabled = True
        txtBranch.Text = ""
        txtItem.Text = ""
        hfBranchId.Value = ""
        hfItemId.Value = ""

        btnAddNew.Visible = True
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = False
        btnCancel.Visible = True

        gvList.Enabled = False

        PopulateList("", "")
    End Sub

    ''' <summary>
    ''' Refills the item dropdown from the txtItem prefix; clearing the items drops the current
    ''' selection.
    ''' </summary>
    Protected Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        PopulateItem()
    End Sub
End Class
