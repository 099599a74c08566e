Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports System.Web

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

#Region " Controls "

    'header

    'items

    'remarks

    'buttons bottom

#End Region

#Region "User Defined Function"

    ''' <summary>
    ''' Returns an empty string when the text is not numeric. Otherwise the number is formatted with
    ''' the composite format string held in Session("Q_FormatQty"), so that session value must be
    ''' set and contain a {0} placeholder for the quantity to appear.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim ReturnValue As String = ""
        If IsNumeric(iValue) Then
            ReturnValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The parameter is already a Double, so the IsNumeric check passes for any value passed in.
    ''' The result depends only on the format string in Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim ReturnValue As String = ""
        If IsNumeric(iValue) Then
            ReturnValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Same pattern as DisplayPrice, but formatted with Session("Q_FormatPercent"); the number is
    ''' passed as is, with no scaling.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim ReturnValue As String = ""
        If IsNumeric(iValue) Then
            ReturnValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return ReturnValue
    End Function

#End Region

#Region " System Generated "

    ''' <summary>
    ''' Init runs before Load, so a request without a user code is sent to the login page before
    ''' Page_Load queries anything.
    ''' </summary>
    Private Sub GoodsReturnForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'put user code to initialize the page here
        InitiatePageDisplay("Goods Return Details")

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These lists are filled only on the first request and rely on view state after that.
        ' PopulatePayentTerms must run before LoadData, because ClearFields selects index 0 and
        ' ViewData selects a stored payment term, and both need the items in place.
        If Not IsPostBack Then

            PopulatePayentTerms()
            PopulateCurrency()
            LoadData()
            GetMainWarehouse()

            Session("transType") = "GRT"
        End If

        ' This check runs on every request, postbacks included. Once the remarks contain "BASED"
        ' in any letter case, as the "Based From: " text set by the copy-from handler does, the
        ' vendor search link stays hidden.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style("display") = "none"
        End If

    End Sub

    ''' <summary>
    ''' The default currency comes from the first generalsettings row, with a null mapped to 'PHP'.
    ''' If there is no settings row, defaultcurr stays "", which matches the "Select Currency"
    ''' placeholder, so the placeholder ends up selected.
    ''' </summary>
    Public Sub PopulateCurrency()
        Dim iDB As New BasePage
        Dim sSQLSelect As String = ""
        Dim dsData As New DataTable
        Dim defaultcurr As String = ""
        Dim row As Object

        sSQLSelect = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dsData = iDB.GetSQLQuery(sSQLSelect, Session("dbName"))
        For Each row In dsData.Rows
            defaultcurr = row("currencyCode")
            Exit For
        Next

        sSQLSelect = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dsData = iDB.GetSQLQuery(sSQLSelect, Session("dbName"))

        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each row In dsData.Rows
            cboCurrency.Items.Add(New ListItem(row("currencyCode"), row("currencyCode")))
        Next
        ' The default is selected only if it appears among the active currencies. Otherwise the
        ' first item, the placeholder, stays selected.
        If Not IsNothing(cboCurrency.Items.FindByValue(defaultcurr)) Then
            cboCurrency.SelectedValue = defaultcurr
        End If
    End Sub

    ''' <summary>
    ''' The session value is cleared first, so a code left over from earlier does not survive when
    ''' no warehouse is flagged as main. If several warehouses are flagged, the first row returned
    ''' is used, and the query has no ORDER BY.
    ''' </summary>
    Public Sub GetMainWarehouse()
        Dim iDB As New BasePage
        Dim sSQLSelect As String = ""
        Dim dsData As New DataTable
        Dim row As Object

        Session("mainWarehouseCode") = ""

        sSQLSelect = "Select warehouseCode From Warehouse where isMain= '1' "
        dsData = iDB.GetSQLQuery(sSQLSelect, Session("dbName"))

        For Each row In dsData.Rows
            Session("mainWarehouseCode") = row("warehouseCode")
            Exit For
        Next

    End Sub

    Public Sub PopulatePayentTerms()
        Dim iDB As New BasePage
        Dim sSQLSelect As String = ""
        Dim dsData As New DataTable
        Dim row As Object

        sSQLSelect = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dsData = iDB.GetSQLQuery(sSQLSelect, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        ' The blank first item lets ClearFields' SelectedIndex = 0 leave no term chosen. It also
        ' lets a header whose paymentTerms is null, which ViewData reads as '', match a list
        ' value.
        cboPaymentTerms.Items.Add(New ListItem("", ""))
        For Each row In dsData.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next
    End Sub

    ''' <summary>
    ''' RemoveUnSavedLine reads the current transNo, brcode, usercd and lblStatus, and is called
    ''' ahead of InitializeSession. The redirect to the list page then ends this response.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("GoodsReturnListForm.aspx")
    End Sub

#End Region

    ''' <summary>
    ''' The lines deleted depend on lblStatus. For a Draft, the header whose draftNo equals the
    ''' session transNo and its lines are removed. Otherwise only lines with a blank transno are
    ''' removed, such as those staged by the copy-from handler. Every delete is limited to the
    ''' current branch and user.
    ''' </summary>
    Public Sub RemoveUnSavedLine()
        Dim sSQL As String = ""
        Dim iDB As New BasePage

        If lblStatus.Text = "Draft" Then
            sSQL = "Delete from goodsreturnh" & _
                   " Where draftNo='" & Session("transNo") & "' " & _
                   "       and brCode = '" & Session("brcode") & "'" & _
                   "       and addedByUser = '" & Session("usercd") & "'"
            iDB.RunSQL(sSQL, Session("dbName"))

            sSQL = "Delete from goodsreturnl" & _
                   " Where transNo='" & Session("transNo") & "' " & _
                   "       and brCode = '" & Session("brcode") & "'" & _
                   "       and usercd = '" & Session("usercd") & "'"
            iDB.RunSQL(sSQL, Session("dbName"))
        Else
            sSQL = "Delete from goodsreturnl" & _
                   " Where transNo='' " & _
                   "       and brCode = '" & Session("brcode") & "'" & _
                   "       and usercd = '" & Session("usercd") & "'"
            iDB.RunSQL(sSQL, Session("dbName"))
        End If

        'remove any unsaved serials
        sSQL = "Delete From serialtrans " & _
               "Where fromModule='GRT' " & _
               "     and transno='" & Session("transNo") & "'" & _
               "      and addedByUser = '" & Session("usercd") & "' "
        iDB.RunSQL(sSQL, Session("dbName"))

    End Sub

#Region "User Defined Procedures"

    'Page Related Procedures
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' The session value is compared with Nothing, so a missing or empty user code both lead to
        ' the login page.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim strMasterControl As String
        Dim lblGenSettingsControl As Label = New Label

        strMasterControl = "lblName"
        ' The master page must contain labels with these IDs. FindControl returns Nothing for a
        ' missing one, and setting Text on it would throw.
        lblGenSettingsControl = CType(Me.Page.Master.FindControl(strMasterControl), Label)
        lblGenSettingsControl.Text = Session("usernm")

        strMasterControl = "lblBranch"
        lblGenSettingsControl = CType(Me.Page.Master.FindControl(strMasterControl), Label)
        lblGenSettingsControl.Text = Session("brnme")

        strMasterControl = "lblDepartment"
        lblGenSettingsControl = CType(Me.Page.Master.FindControl(strMasterControl), Label)
        lblGenSettingsControl.Text = Session("departmentName")

        strMasterControl = "lblModule"
        lblGenSettingsControl = CType(Me.Page.Master.FindControl(strMasterControl), Label)
        lblGenSettingsControl.Text = mTitle
    End Sub

    ''' <summary>
    ''' Session("transNo") chooses between the new path and the existing path. PopulateItems,
    ''' DisplayChild and PopulateSerial branch on the same session value, not on txtTransNo.
    ''' </summary>
    Public Sub LoadData()
        If Session("transNo") = "" Then
            'user is adding a new goods return
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            ' Only the text box gets the generated number. Session("transNo") stays "", so the
            ' unnumbered lines of this user and branch are the ones listed.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            lnkSearchCustomer.Style("display") = "inline"
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            btnAddNew.Visible = False

            txtVendorCode.Focus()
        Else
            'user is accessing an existing goods return
            EnableFields(False)
            ' This assignment must come before ViewData, which looks up the header by
            ' txtTransNo.Text.
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = True
            btnAddNew.Visible = True
            EnableDisableGvList(False)
            lnkSearchCustomer.Style("display") = "none"

            ' A Closed return cannot be closed again, so the Close button shown above is hidden
            ' here.
            If lblStatus.Text = "Closed" Then
                btnClose.Visible = False
            End If
        End If
        ' PopulateItems runs last on both paths. Its line sum replaces the totalBeforeDiscount
        ' that ViewData loaded from the stored header.
        PopulateItems()
    End Sub

    Public Sub PopulateItems()
        Dim iDB As New BasePage
        Dim sSQLSelect As String = ""
        Dim dsData As New DataTable

        If Session("transNo") = "" Then
            ' The top grid shows only lines with no BOM or the FG line of a BOM. The RM lines are
            ' shown in the nested grid by DisplayChild. Rows come newest first, and prices are
            ' formatted with two decimals here, against six in the child grid.
            sSQLSelect = "select p.grlID, " & _
                        "       p.serNo, " & _
                        " 	    p.itemcd, " & _
                        " 	    p.itemnm, " & _
                        " 	    p.qty, " & _
                        "       p.wrhse, " & _
                        "       p.qty as openQty, " & _
                        "       ifnull(p.UoMCode,'') as UoMCode, " & _
                        " 	    ifnull(p.itemsperunit,'1') as itemsperunit, " & _
                        " 	    format(ifnull(p.unitPrice,0),2) as uprice, " & _
                        " 	    format((ifnull(p.unitPrice,0) * p.qty),2) as totalPrice, " & _
                        "       " & _
                        "        Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                        "       (Case Ifnull(i.manageItemBy,'None') " & _
                        "           When 'None' then 0 " & _
                        "           Else Ifnull((  " & _
                        "                       Select sum(qty)  " & _
                        "                        From serialtrans  " & _
                        "                         where itemcode = p.itemcd " & _
                        "                               and isActive = '1' " & _
                        "                               and fromModule = 'GRT' " & _
                        "                               and transNo = '" & Trim(Session("transNo")) & "' " & _
                        "                               and addedByUser = '" & Trim(Session("usercd")) & "' " & _
                        "                      ),0)" & _
                        "       End) as noOfSerial," & _
                        "       ifnull(p.bomID,'0') as bomID, " & _
                        "       /*ifnull(p.vatinc,'N') as vatinc, */" & _
                        "       ifnull(p.bomClass,'') as bomClass " & _
                        "From goodsreturnl p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno=''" & _
                        "       and p.lnstatus=''" & _
                        "       and p.brcode='" & Session("brcode") & "'" & _
                        "       and p.usercd='" & Session("usercd") & "' " & _
                        "       and ( " & _
                        "                (ifnull(p.bomID,'0') = 0) " & _
                        "                or " & _
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "           ) " & _
                        "Order by p.dtAdded desc "
        Else
            ' A numbered return is read by its number alone. A null openQty is shown as 0, and
            ' serials from any user are counted.
            sSQLSelect = "select p.grlID, " & _
                         "       p.serNo, " & _
                         " 	    p.itemcd, " & _
                         " 	    p.itemnm, " & _
                         " 	    p.qty, " & _
                         "       p.wrhse, " & _
                         "       ifnull(p.openQty,0) as openQty, " & _
                         "       ifnull(p.UoMCode,'') as UoMCode, " & _
                         " 	    ifnull(p.itemsperunit,'1') as itemsperunit, " & _
                         " 	    format(ifnull(p.unitPrice,0),2) as uprice, " & _
                         " 	    format((ifnull(p.unitPrice,0) * p.qty),2) as totalPrice, " & _
                         "       " & _
                         "        Ifnull(i.manageItemBy,'None') as manageItemBy," & _
                         "       (Case Ifnull(i.manageItemBy,'None') " & _
                         "           When 'None' then 0 " & _
                         "           Else Ifnull((  " & _
                         "                       Select sum(qty)  " & _
                         "                        From serialtrans  " & _
                         "                         where itemcode = p.itemcd " & _
                         "                               and isActive = '1' " & _
                         "                               and fromModule = 'GRT' " & _
                         "                               and transNo = '" & Trim(Session("transNo")) & "' " & _
                         "                      ),0)" & _
                         "       End) as noOfSerial," & _
                         "       ifnull(p.bomID,'0') as bomID, " & _
                         "       /*ifnull(p.vatinc,'N') as vatinc, */" & _
                         "       ifnull(p.bomClass,'') as bomClass " & _
                         "From goodsreturnl p " & _
                         "Left Join Item I on p.itemcd = I.itmcode " & _
                         "where p.transno='" & Session("transNo") & "' " & _
                         "       and ( " & _
                         "                (ifnull(p.bomID,'0') = 0) " & _
                         "                or " & _
                         "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                         "           ) " & _
                         "Order by p.dtAdded desc "
        End If

        dsData = iDB.GetSQLQuery(sSQLSelect, Session("dbName"))
        gvList.DataSource = dsData
        gvList.DataBind()

        ' Column 8 and the add-item link are available only while the return has no number.
        If Session("transNo") = "" Then
            gvList.Columns(8).Visible = True
            AddItemLink.Visible = True
            EnableDisableGvList(True)
        Else
            gvList.Columns(8).Visible = False
            AddItemLink.Visible = False
            EnableDisableGvList(False)
        End If

        ' The document type is locked as soon as any line exists.
        If dsData.Rows.Count > 0 Then
            cboDocType.Enabled = False
        End If

        'display footer
        Dim TotalPrice As Double = 0
        Dim TotalQty As Double = 0
        Dim ctr As Integer = 0

        ' The sum uses each line's total already rounded to two decimals by SQL. For example,
        ' three lines at 0.333 each add up to 0.99, not 0.999.
        For Each row As Object In dsData.Rows
            TotalPrice = TotalPrice + CDbl(row("totalPrice"))
            TotalQty = TotalQty + CDbl(row("qty"))

            ' Grid rows are only bomID 0 or FG lines, so only tracked lines without a BOM can be
            ' coloured here. The ctr guard keeps the index within the rows actually bound.
            If UCase(row("manageItemBy")) <> "NONE" And (row("bomID") = "0" Or (row("bomID") <> "0" And row("bomClass") = "RM")) And ctr < gvList.Rows.Count Then
                If CDbl(row("qty")) <> CDbl(row("noOfSerial")) Then
                    gvList.Rows(ctr).BackColor = Drawing.Color.LightYellow
                Else
                    gvList.Rows(ctr).BackColor = Drawing.Color.White
                End If
            End If
            ctr = ctr + 1
        Next

        'refresh show
        If IsNumeric(Session("shownRowIndex")) And IsNumeric(Session("shownBomID")) Then
            Dim imgShow As ImageButton = TryCast(gvList.Rows(Session("shownRowIndex")).FindControl("imgShow"), ImageButton)
            ' The CommandArgument is flipped on each call. "Show" opens the panel and becomes
            ' "Hide" with the minus icon, and "Hide" closes it and goes back to "Show".
            If imgShow.CommandArgument = "Show" Then
                gvList.Rows(Session("shownRowIndex")).FindControl("pnlRawmaterials").Visible = True
                imgShow.CommandArgument = "Hide"
                imgShow.ImageUrl = "~/images/minus.png"
            Else
                gvList.Rows(Session("shownRowIndex")).FindControl("pnlRawmaterials").Visible = False
                imgShow.CommandArgument = "Show"
                imgShow.ImageUrl = "~/images/plus.png"
            End If

            ' The RM lines of the stored BOM are rebound into the nested grid of that row.
            DisplayChild(gvList.Rows(Session("shownRowIndex")), Session("shownBomID"))
        End If

        lblTotalQty.Text = FormatNumber(TotalQty, 6)
        ' The raw Double is written here, and ComputeTotalPaymentDue then reformats it to six
        ' decimals. For example, lines of 60 and 40 with a discount of 10 and no freight or tax
        ' give a payment due of 90.000000.
        txtTotalBeforeDiscount.Text = TotalPrice
        ComputeTotalPaymentDue()
    End Sub


    'Header Related Procedures
    Public Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        ' The class is trimmed but compared case-sensitively. For example, (" FG", 12) gives True,
        ' ("fg", 12) gives False, and ("FG", 0) gives False.
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


#End Region

End Class
