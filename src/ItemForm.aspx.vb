' Backs a page that shows one item record, lets the user create, edit or soft-delete it, and lists
' the item's stock in each warehouse. The current item lives in Session("code"): an empty value
' means a new item and a non-empty one means an existing item, and Page_Load, LoadData,
' btnSave_Click, btnAddNew_Click and btnDelete_Click each read or switch it. Extra item columns
' are described by active OUDF rows, and CreateHeaderUDF builds a text box or drop-down for each
' during pnlUDF's Init. ViewData, ClearFields, EnableFields and btnSave_Click later find those
' controls by the "txtU_"/"cboU_" prefix plus aliasID. SQL is built by joining strings, with text
' values passed through EscapeSqlText and run through a fresh BasePage against the database named
' in Session("dbName").
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class ItemForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' tdMain and tdUDF are the two layout cells; CreateHeaderUDF widens tdMain to 100% and hides
    ''' tdUDF when the item table has no active custom fields.
    ''' </summary>
    Protected WithEvents tdMain As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents txtCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtForeignDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkInventoryItem As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSalesItem As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPurchaseItem As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkVatableItem As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboItemType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboItemGroup As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboVendor As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtBarcode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cbomanufacturer As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboManagedBy As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' trManagementMethod and trIssuePrimarilyBy are shown or hidden by ViewData depending on the
    ''' stored manageItemBy value.
    ''' </summary>
    Protected WithEvents trManagementMethod As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents cboManagementMethod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents trIssuePrimarilyBy As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents cboIssuePrimarilyBy As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboUoMSales As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtNumInSales As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboUoMPurchasing As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtNumInBuy As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboUoMInventory As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboPriceList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtUnitPrice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLastPurcahsePrice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboOnHold As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboPlanningMethod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboProcurementMethod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboWarrantyTemplate As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkSenior As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPWD As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPromo As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' The conversion row starts hidden on the first load and is hidden again after
    ''' btnAddConversion_Click saves a conversion.
    ''' </summary>
    Protected WithEvents trUoMConversion As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tblConversion As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents txtAltQty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboAltUoM As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtBaseQty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBaseUoM As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddConversion As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' gvList holds one row per active warehouse, filled by PopulateList; ViewData hides it when
    ''' the item is not an inventory item.
    ''' </summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents tdUDF As Global.System.Web.UI.HtmlControls.HtmlTableCell
    ''' <summary>
    ''' pnlUDF receives the custom-field controls that CreateHeaderUDF creates on every request
    ''' during the panel's Init.
    ''' </summary>
    Protected WithEvents pnlUDF As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnMessagePopupTargetButton As Global.System.Web.UI.WebControls.Button
    Protected WithEvents mpeMessagePopup As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents pnlMessageBox As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblMessagePopupHeading As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LinkButton1 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ltrMessagePopupImage As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblMessagePopupText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnOk2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents cbe As Global.AjaxControlToolkit.ConfirmButtonExtender
    Protected WithEvents mpe As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents pnlPopup As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnYes As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnNo As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' hDetails and wrHseCode are the headings of the detail popup, and gvDataList is its grid;
    ''' LoadDetails sets all three.
    ''' </summary>
    Protected WithEvents hDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents wrHseCode As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanelList As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvDataList As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Passed to CustomFields as the OUDF tableID, so only custom fields defined for items are
    ''' built, read and saved on this page.
    ''' </summary>
    Dim g_TableName As String = "item"

#Region "Functions"

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise the value is parsed as Double and
    ''' formatted with the pattern in Session("Q_FormatQty"). For example, with a pattern of
    ''' "{0:N2}" under an en-US culture, "1234.5" becomes "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Same approach as DisplayQty but uses Session("Q_FormatPrice"); ViewData uses it to show
    ''' numeric custom text fields, and a stored non-numeric value comes back as "".
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As String) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(CStr(Session("Q_FormatPrice")), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats a percentage with the pattern in Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
    End Function

    ''' <summary>
    ''' Prepares text for a single-quoted literal in the MySQL-style SQL used here (ifnull, LIMIT,
    ''' DATE_FORMAT), where a backslash acts as an escape. Backslashes are doubled and each quote
    ''' becomes two quotes, so O'Neil\A becomes O''Neil\\A.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

#End Region

#Region "Page Events"

    ''' <summary>
    ''' Init runs before Load, so a user without Session("usercd") is redirected to the login page
    ''' before any item data is queried.
    ''' </summary>
    Private Sub ItemForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Item Details")
    End Sub

#End Region

#Region "Form 1 Events"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' A non-empty "c" query value replaces Session("code") on the first load only; postbacks keep
        ' the session value. An absent or empty value keeps whatever item the session already holds.
        If IsPostBack = False And Me.Page.Request.QueryString("c") IsNot Nothing And Me.Page.Request.QueryString("c") <> "" Then
            Dim mCode As String = Request.QueryString("c").ToString
            If mCode <> "" Then
                Session("code") = Request.QueryString("c").ToString
            End If
        End If

        ' The drop-downs are filled before LoadData because ViewData sets their SelectedValue,
        ' which must match an existing item. On postbacks, the lists and selections are restored
        ' from view state instead.
        If IsPostBack = False Then
            PopulateItemGroup()
            PopulateManufacturer()
            PopulateAltUoM()
            PopulateWarrantyTemplate()
            PopulateVendor()
            trUoMConversion.Style("display") = "none"
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' The union adds a blank row so "no vendor" can be chosen and stored as an empty prefVendor.
    ''' Ordering the combined result by name puts the empty name first, so index 0 is the blank
    ''' entry, which ClearFields relies on.
    ''' </summary>
    Public Sub PopulateVendor()
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "(select '' as code, '' as name) union " & _
                                "(select code,vendorname as name " & _
                                "from Vendor where isactive=1) " & _
                "Order by name "

        ' The union (not union all) also drops exact duplicate code/name pairs.
        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        cboVendor.Items.Clear()

        For Each dr In DT.Rows
            cboVendor.Items.Add(New ListItem(dr("name"), dr("code")))
        Next

    End Sub

    ''' <summary>
    ''' Same blank-first layout as the vendor list; ValidateFields treats SelectedIndex 0 as "no
    ''' group selected", so the blank row must sort first.
    ''' </summary>
    Public Sub PopulateItemGroup()
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "(select '' as code, '' as name) union " & _
                                "(select code,description as name " & _
                                "from ItemGroup where isactive=1) " & _
                "Order by name "

        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        cboItemGroup.Items.Clear()

        For Each dr In DT.Rows
            cboItemGroup.Items.Add(New ListItem(dr("name"), dr("code")))
        Next

    End Sub

    ''' <summary>
    ''' Templates have only a name, which serves as both the text and the value, and is what gets
    ''' saved as WarrntTmpl.
    ''' </summary>
    Public Sub PopulateWarrantyTemplate()
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "(select '' as TmpltName) union " & _
                                "(select TmpltName " & _
                                "from contracttemplate where isactive=1) " & _
                "Order by TmpltName "

        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        cboWarrantyTemplate.Items.Clear()

        For Each dr In DT.Rows
            cboWarrantyTemplate.Items.Add(New ListItem(dr("TmpltName"), dr("TmpltName")))
        Next

    End Sub

    ''' <summary>
    ''' The '-1' row stands for "no manufacturer"; ViewData maps a NULL firmcode back to '-1' so
    ''' that this entry is selected, and saving writes both the code and the displayed name.
    ''' </summary>
    Public Sub PopulateManufacturer()
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "(select '-1' as code, '- No Manufacturer -' as name) union " & _
                                "(select code,description as name " & _
                                "from manufacturer where isactive=1) " & _
                "Order by name "

        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        cbomanufacturer.Items.Clear()

        For Each dr In DT.Rows
            cbomanufacturer.Items.Add(New ListItem(dr("name"), dr("code")))
        Next

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Returns to the list page without saving; Session("code") is left as it is.
        Response.Redirect("ItemListForm.aspx")
    End Sub

    ''' <summary>
    ''' Response.Redirect(url) ends the response, so users without Session("usercd") never reach the
    ''' master-page label code below.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Display information in page master
        Dim lbl As New Label
        ' Each label must exist on the master page; FindControl returns Nothing for a missing ID,
        ' and setting Text on it would then throw.
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub


#End Region

#Region "Form Code - 1"

    ''' <summary>
    ''' Chooses between the two page modes from Session("code"): an empty value gives an editable
    ''' blank form for a new item, and a value gives a read-only view of that item with Add, Edit
    ''' and Delete shown.
    ''' </summary>
    Public Sub LoadData()
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            PopulateList()

            ' New items default to inventory, sales and purchase items; ClearFields has just
            ' unchecked these, so the defaults must be set after it.
            chkInventoryItem.Checked = True
            chkSalesItem.Checked = True
            chkPurchaseItem.Checked = True

            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            ' The code is placed in txtCode before ViewData because ViewData's WHERE clause reads
            ' txtCode.Text rather than the session.
            EnableFields(False)
            txtCode.Text = CStr(Session("code"))
            txtCode.Enabled = False

            ViewData()

            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reads one item row and copies it into the form controls, including the custom fields. The
    ''' ifnull defaults in the query keep DBNull out of the assignments below, so each column yields
    ''' a usable string or number.
    ''' </summary>
    Public Sub ViewData()
        Dim cCls As New BasePage
        Dim DT As New DataTable
        Dim mQuery As String = ""
        Dim mFields As String = ""

        Dim mDT As New DataTable

        ' Each active custom field adds one aliased column ending in a comma, so the fixed
        ' "isActive" column can follow directly. For aliasIDs Color and Size, mFields becomes
        ' "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,".
        mDT = CustomFields(g_TableName)

        For Each dr In mDT.Rows
            If Trim(mFields) = "" Then
                mFields = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                mFields = mFields & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If
        Next

        mQuery = "select itmcode, " & _
                       "itmnme, " & _
                       "ifnull(itmsgrpcod,'') as itmsgrpcod, " & _
                       "ifnull(itmsgrpnam,'') as itmsgrpnam, " & _
                       "ifnull(firmcode,'-1') as firmcode, " & _
                       "ifnull(firmname,'- No Manufacturer -') as firmname, " & _
                       "ifnull(foreignName, '') as foreignName, " & _
                       "ifnull(itemType, '') as itemType, " & _
                       "ifnull(invntItem, '0') as invntItem, " & _
                       "ifnull(salesItem, '0') as salesItem, " & _
                       "ifnull(purchaseItem, '0') as purchaseItem, " & _
                       "ifnull(manageItemBy, '') as manageItemBy, " & _
                       "ifnull(managementMethod, '') as managementMethod, " & _
                       "ifnull(issuePrimarilyBy, '') as issuePrimarilyBy, " & _
                       "ifnull(salesUoM,'') as salesUoM, " & _
                       "ifnull(purchasingUoM, '') as purchasingUoM, " & _
                       "ifnull(inventoryUoM, '') as inventoryUoM, " & _
                       "ifnull(priceList, '') as priceList, " & _
                       "ifnull(unitPrice,0) as unitPrice, " & _
                       "ifnull(lastPurchasedPrice,0) as lastPurchasedPrice, " & _
                       "ifnull(planningMethod,'NONE') as planningMethod, " & _
                       "ifnull(procurementMethod,'') as procurementMethod, " & _
                        mFields & _
                       "isActive, " & _
                       "onhold, " & _
                       "ifnull(barcode,'') as barcode, " & _
                       "ifnull(numinbuy, '1') as numinbuy, " & _
                       "ifnull(numinsales, '1') as numinsales, " & _
                       "ifnull(senCitizenDiscount, '0') as senCitizenDiscount, " & _
                       "ifnull(pwdDiscount, '0') as pwdDiscount, " & _
                       "ifnull(promoDiscount, '0') as promoDiscount, " & _
                       "ifnull(WarrntTmpl,'') as WarrntTmpl, " & _
                       "ifnull(U_APN1,'') as U_APN1, " & _
                       "ifnull(U_APN2,'') as U_APN2, " & _
                       "ifnull(U_MainGroup,'') as U_MainGroup, " & _
                       "ifnull(prefVendor,'') as prefVendor, " & _
                       "ifnull(isVatable, '0') AS isVatable " & _
               "From Item " & _
               "Where itmcode='" & EscapeSqlText(Trim(txtCode.Text)) & "' "

        DT = cCls.GetSQLQuery(mQuery, Session("dbName"))

        ' Only the first row is used because of the Exit For at the end of the body. If no row
        ' matches, every control keeps its current value.
        For Each dr In DT.Rows
            txtDescription.Text = dr("itmnme")
            txtForeignDescription.Text = dr("foreignName")
            ' These Boolean assignments are late-bound conversions: 0 or "0" gives False, and a
            ' nonzero number or numeric string gives True.
            chkInventoryItem.Checked = dr("invntItem")
            chkSalesItem.Checked = dr("salesItem")
            chkPurchaseItem.Checked = dr("purchaseItem")
            ' Each SelectedValue must match an item already in the list; lists filled here come
            ' from Page_Load, and the others from their markup.
            cboItemType.SelectedValue = dr("itemType")
            cboItemGroup.SelectedValue = dr("itmsgrpcod")
            cbomanufacturer.SelectedValue = dr("firmcode")
            cboManagedBy.SelectedValue = dr("manageItemBy")
            cboManagementMethod.SelectedValue = dr("managementMethod")
            cboIssuePrimarilyBy.SelectedValue = dr("issuePrimarilyBy")
            cboUoMSales.SelectedValue = dr("salesUoM")
            cboUoMPurchasing.SelectedValue = dr("purchasingUoM")
            cboUoMInventory.SelectedValue = dr("inventoryUoM")
            cboPriceList.SelectedValue = dr("priceList")
            txtUnitPrice.Text = dr("unitPrice")
            txtLastPurcahsePrice.Text = dr("lastPurchasedPrice")
            cboOnHold.SelectedValue = dr("onhold")
            chkVatableItem.Checked = dr("isVatable")
            cboPlanningMethod.SelectedValue = dr("planningMethod")
            cboProcurementMethod.SelectedValue = dr("procurementMethod")
            cboWarrantyTemplate.SelectedValue = dr("WarrntTmpl")

            ' "None" or an empty manageItemBy hides the management method and issue rows; any
            ' other value shows them as table rows.
            If dr("manageItemBy") = "None" Or dr("manageItemBy") = "" Then
                trManagementMethod.Style("display") = "none"
                trIssuePrimarilyBy.Style("display") = "none"
            Else
                trManagementMethod.Style("display") = "table-row"
                trIssuePrimarilyBy.Style("display") = "table-row"
            End If

            ' PopulateList filters by Session("code"), which LoadData and btnSave_Click have
            ' already set to the code being viewed.
            PopulateList()
            ' The warehouse grid is only meaningful for inventory items, so it follows the
            ' checkbox just loaded from the row.
            If chkInventoryItem.Checked Then
                gvList.Visible = True
            Else
                gvList.Visible = False

            End If

            txtNumInBuy.Text = dr("numinbuy")
            txtNumInSales.Text = dr("numinsales")
            txtBarcode.Text = dr("barcode")
            chkSenior.Checked = dr("senCitizenDiscount")
            chkPWD.Checked = dr("pwdDiscount")
            chkPromo.Checked = dr("promoDiscount")
            cboVendor.SelectedValue = dr("prefVendor")

            ' Copies each custom column into the control CreateHeaderUDF built for it. The control
            ' is found by prefix, where validation type N means a text box and V means a
            ' drop-down. Only data types A and N are copied here, and numeric text fields are
            ' formatted through DisplayPrice.
            For Each drTmp In mDT.Rows
                If Trim(mFields) = "" Then
                    mFields = "ifnull(U_" & drTmp("aliasID") & ",'') as U_" & drTmp("aliasID") & ","
                Else
                    mFields = mFields & "ifnull(U_" & drTmp("aliasID") & ",'') as U_" & drTmp("aliasID") & ","
                End If

                If drTmp("dataType") = "A" Then
                    Select Case drTmp("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drTmp("aliasID")), TextBox)
                            txt.Text = dr("U_" & drTmp("aliasID"))
                        Case "V"
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drTmp("aliasID")), DropDownList)
                            cbo.SelectedValue = dr("U_" & drTmp("aliasID"))
                    End Select
                Else
                    If drTmp("dataType") = "N" Then
                        Select Case drTmp("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drTmp("aliasID")), TextBox)
                                txt.Text = DisplayPrice(dr("U_" & drTmp("aliasID")))
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drTmp("aliasID")), DropDownList)
                                cbo.SelectedValue = dr("U_" & drTmp("aliasID"))
                        End Select
                    End If
                End If
            Next

            ' Stops after the first row.
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Lists every active warehouse with the current item's balances for the session branch; the
    ''' left join keeps warehouses without an itembranch row, and ifnull turns their balances into
    ''' zeros. Available is onHand + onOrder − isComitted, so 10 on hand, 5 on order and 3 committed
    ''' gives 12. Stripping "WHSE" and casting to UNSIGNED sorts WHSE2 before WHSE10, and
    ''' warehousecode breaks ties.
    ''' </summary>
    Public Sub PopulateList()
        Dim DT As New DataTable
        Dim mQuery As String = ""
        Dim oBase As New BasePage

        mQuery = "select W.warehousename as whse, " & _
                        "W.warehousecode as whseCode, " & _
                        "ifnull(B.onHand, 0) onHand, " & _
                        "ifnull(B.isComitted, 0) isComitted, " & _
                        "ifnull(B.onOrder, 0) onOrder, " & _
                        "(ifnull(B.onHand,0) + ifnull(B.onOrder, 0) - ifnull(B.isComitted, 0)) available, " & _
                        "replace(warehousecode,'WHSE','') as wrhse " & _
                 "From warehouse W " & _
                        "Left Join itembranch B on B.wareHouse = W.warehouseCode and B.brcode='" & EscapeSqlText(Session("brcode")) & "' and B.itemCode='" & EscapeSqlText(Trim(Session("code"))) & "' " & _
                 "Where W.isActive = 1 " & _
                 "Order by CAST(wrhse AS UNSIGNED), W.warehousecode "

        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        gvList.DataSource = DT
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Resets every control to its blank state: index 0 is the blank or default entry in the filled
    ''' lists, and cboPriceList is cleared to no selection with -1.
    ''' </summary>
    Public Sub ClearFields()
        txtCode.Text = ""
        txtDescription.Text = ""
        txtForeignDescription.Text = ""
        chkInventoryItem.Checked = False
        chkSalesItem.Checked = False
        chkPurchaseItem.Checked = False
        cboItemType.SelectedIndex = 0
        cboItemGroup.SelectedIndex = 0
        cbomanufacturer.SelectedIndex = 0
        cboManagedBy.SelectedIndex = 0
        cboManagementMethod.SelectedIndex = 0
        cboIssuePrimarilyBy.SelectedIndex = 0
        cboUoMSales.SelectedIndex = 0
        cboUoMPurchasing.SelectedIndex = 0
        cboUoMInventory.SelectedIndex = 0
        cboPriceList.SelectedIndex = -1
        txtUnitPrice.Text = ""
        txtLastPurcahsePrice.Text = ""
        cboOnHold.SelectedIndex = 0
        cboPlanningMethod.SelectedIndex = 0
        cboProcurementMethod.SelectedIndex = 0
        cboWarrantyTemplate.SelectedIndex = 0
        txtNumInBuy.Text = ""
        txtNumInSales.Text = ""
        txtBarcode.Text = ""
        chkSenior.Checked = False
        chkPWD.Checked = False
        chkPromo.Checked = False
        cboVendor.SelectedIndex = 0

        Dim DTUDF As New DataTable

        DTUDF = CustomFields(g_TableName)

        ' Custom controls are matched by validation type alone, so they must already exist in
        ' pnlUDF; CreateHeaderUDF creates them during Init only when Session("dbName") is
        ' non-blank.
        For Each dr In DTUDF.Rows
            Select Case dr("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txt.Text = ""
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cbo.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Turns the editable controls on or off together. Price list, unit price, last purchase price
    ''' and on-hold are always disabled, whatever mEnable is.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtDescription.Enabled = mEnable
        txtForeignDescription.Enabled = mEnable
        chkInventoryItem.Enabled = mEnable
        chkSalesItem.Enabled = mEnable
        chkPurchaseItem.Enabled = mEnable
        chkVatableItem.Enabled = mEnable
        cboItemType.Enabled = mEnable
        cboItemGroup.Enabled = mEnable
        cbomanufacturer.Enabled = mEnable
        cboManagedBy.Enabled = mEnable
        cboManagementMethod.Enabled = mEnable
        cboIssuePrimarilyBy.Enabled = mEnable
        cboUoMSales.Enabled = mEnable
        cboUoMPurchasing.Enabled = mEnable
        cboUoMInventory.Enabled = mEnable
        cboPriceList.Enabled = False
        txtUnitPrice.Enabled = False
        txtLastPurcahsePrice.Enabled = False
        cboOnHold.Enabled = False
        cboPlanningMethod.Enabled = mEnable
        cboProcurementMethod.Enabled = mEnable
        cboWarrantyTemplate.Enabled = mEnable

        ' The serial check runs after the general enabling so it can override it: once serial
        ' transactions exist for the item, how it is managed can no longer be changed.
        If mEnable = True Then
            If CheckIfHasSerial() = True Then
                cboManagedBy.Enabled = False
                cboManagementMethod.Enabled = False
                cboIssuePrimarilyBy.Enabled = False
            End If
        End If

        txtNumInBuy.Enabled = mEnable
        txtNumInSales.Enabled = mEnable
        txtBarcode.Enabled = mEnable
        chkSenior.Enabled = mEnable
        chkPWD.Enabled = mEnable
        chkPromo.Enabled = mEnable
        cboVendor.Enabled = mEnable

        Dim DTUDF As New DataTable

        DTUDF = CustomFields(g_TableName)

        ' Custom controls follow the same flag, found by the same ID pattern that CreateHeaderUDF
        ' uses.
        For Each dr In DTUDF.Rows
            Select Case dr("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txt.Enabled = mEnable
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cbo.Enabled = mEnable
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Returns True when at least one serialtrans row references Session("code"); LIMIT 1 stops at
    ''' the first match. A blank code, as for a new item, returns False without querying.
    ''' </summary>
    Public Function CheckIfHasSerial() As Boolean
        Dim DT As New DataTable
        Dim mQuery As String = ""
        Dim oBase As New BasePage

        If Trim(Session("code")) <> "" Then
            mQuery = "select transID " & _
                       "From serialtrans " & _
                       " Where itemCode='" & EscapeSqlText(Trim(Session("code"))) & "' " & _
                       "LIMIT 1 "

            DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

            If DT.Rows.Count > 0 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Enables the form but keeps the code locked. The code is the UPDATE's WHERE key, and
    ''' ValidateFields skips its duplicate-code check when txtCode is disabled; the disabled state
    ''' carries into the Save postback through view state.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False

        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    ''' <summary>
    ''' Saves the form after ValidateFields passes: an empty Session("code") builds an INSERT, and
    ''' otherwise an UPDATE of the row whose code is in txtCode. A numeric custom field with a
    ''' non-numeric value stops the save before any SQL runs.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() Then
            Dim mQuery As String = ""
            Dim oBase As New BasePage

            If Session("code") = "" Then
                Dim mFieldsUDFName As String = ""
                Dim mFieldsUDFValue As String = ""
                Dim mDT As New DataTable

                mDT = CustomFields(g_TableName)

                ' The column list and value list are built in the same loop and in the same order,
                ' so their positions line up. Both end in a comma so the fixed columns can follow.
                ' A text field Color holding Red adds "U_Color," and "'Red',".
                For Each dr In mDT.Rows
                    ' Only data types A and N get a column, so custom fields of other types are
                    ' left out of the INSERT.
                    If dr("dataType") = "A" Or dr("dataType") = "N" Then
                        If Trim(mFieldsUDFName) = "" Then
                            mFieldsUDFName = "U_" & dr("aliasID") & ","
                        Else
                            mFieldsUDFName = mFieldsUDFName & "U_" & dr("aliasID") & ","
                        End If
                    End If

                    If dr("dataType") = "A" Then
                        Select Case dr("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)

                                If Trim(mFieldsUDFValue) = "" Then
                                    mFieldsUDFValue = "'" & Trim(EscapeSqlText(txt.Text)) & "',"
                                Else
                                    mFieldsUDFValue = mFieldsUDFValue & "'" & Trim(EscapeSqlText(txt.Text)) & "',"
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)

                                If Trim(mFieldsUDFValue) = "" Then
                                    mFieldsUDFValue = "'" & Trim(EscapeSqlText(cbo.SelectedValue)) & "',"
                                Else
                                    mFieldsUDFValue = mFieldsUDFValue & "'" & Trim(EscapeSqlText(cbo.SelectedValue)) & "',"
                                End If
                        End Select
                    Else
                        If dr("dataType") = "N" Then
                            Select Case dr("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)

                                    ' Numeric custom values are converted with CDbl before being
                                    ' written; a value that fails IsNumeric aborts the whole save
                                    ' with a popup.
                                    If IsNumeric(txt.Text) Then
                                        If Trim(mFieldsUDFValue) = "" Then
                                            mFieldsUDFValue = "'" & CDbl(txt.Text) & "',"
                                        Else
                                            mFieldsUDFValue = mFieldsUDFValue & "'" & CDbl(txt.Text) & "',"
                                        End If
                                    Else
                                        ' Apostrophes are removed from the field description
                                        ' because ShowPopupMessage places the message inside a
                                        ' single-quoted script string.
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                    If IsNumeric(cbo.SelectedValue) Then
                                        If Trim(mFieldsUDFValue) = "" Then
                                            mFieldsUDFValue = "'" & CDbl(cbo.SelectedValue) & "', "
                                        Else
                                            mFieldsUDFValue = mFieldsUDFValue & "'" & CDbl(cbo.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                        End If
                    End If
                Next

                ' Besides the form values, the INSERT always writes onhold '0', isActive '1',
                ' dtAdded now() and the session user as addedByUser. The group and manufacturer
                ' names are copied from the selected list text next to their codes.
                mQuery = "Insert Into item ( " & _
                            "itmcode, " & _
                            "itmnme, " & _
                            "foreignName, " & _
                            "itmsgrpcod, " & _
                            "itmsgrpnam, " & _
                            "firmcode, " & _
                            "firmname, " & _
                            "itemType, " & _
                            "invntItem, " & _
                            "salesItem, " & _
                            "purchaseItem, " & _
                            "manageItemBy, " & _
                            "managementMethod, " & _
                            "issuePrimarilyBy, " & _
                            "salesUoM, " & _
                            "purchasingUoM, " & _
                            "inventoryUoM, " & _
                            "onhold, " & _
                            "planningMethod, " & _
                            "procurementMethod, " & _
                            "WarrntTmpl, " & _
                            "barcode, " & _
                            "numinbuy, " & _
                            "numinsales, " & _
                            "senCitizenDiscount, " & _
                            "pwdDiscount, " & _
                            "promoDiscount, " & _
                            "prefvendor, " & _
                            mFieldsUDFName & _
                            "isActive, " & _
                            "dtAdded, " & _
                            "addedByUser, " & _
                            "isVatable " & _
                        " ) Values ( " & _
                             " '" & Trim(EscapeSqlText(txtCode.Text)) & "', " & _
                             " '" & Trim(EscapeSqlText(txtDescription.Text)) & "', " & _
                             " '" & Trim(EscapeSqlText(txtForeignDescription.Text)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboItemGroup.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboItemGroup.SelectedItem.Text)) & "', " & _
                             " '" & Trim(EscapeSqlText(cbomanufacturer.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cbomanufacturer.SelectedItem.Text)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboItemType.SelectedValue)) & "', " & _
                             " '" & IIf(chkInventoryItem.Checked, 1, 0) & "', " & _
                             " '" & IIf(chkSalesItem.Checked, 1, 0) & "', " & _
                             " '" & IIf(chkPurchaseItem.Checked, 1, 0) & "', " & _
                             " '" & Trim(EscapeSqlText(cboManagedBy.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboManagementMethod.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboIssuePrimarilyBy.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboUoMSales.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboUoMPurchasing.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboUoMInventory.SelectedValue)) & "', " & _
                             " '0', " & _
                             " '" & Trim(EscapeSqlText(cboPlanningMethod.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboProcurementMethod.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(cboWarrantyTemplate.SelectedValue)) & "', " & _
                             " '" & Trim(EscapeSqlText(txtBarcode.Text)) & "', " & _
                             " '" & CDbl(txtNumInBuy.Text) & "', " & _
                             " '" & CDbl(txtNumInSales.Text) & "', " & _
                             " '" & IIf(chkSenior.Checked, 1, 0) & "', " & _
                             " '" & IIf(chkPWD.Checked, 1, 0) & "', " & _
                             " '" & IIf(chkPromo.Checked, 1, 0) & "', " & _
                             " '" & Trim(EscapeSqlText(cboVendor.SelectedValue)) & "', " & _
                             mFieldsUDFValue & _
                             " '1', " & _
                             " now(), " & _
                             " '" & EscapeSqlText(Session("usercd")) & "', " & _
                             " '" & IIf(chkVatableItem.Checked, 1, 0) & "') " & _
                       " "
            Else
                ' The UPDATE branch builds "column = value," pairs in place of separate lists,
                ' under the same type rules; a text field Color holding Red adds "U_Color =
                ' 'Red',".
                Dim mFieldsUDF As String = ""
                Dim mDT As New DataTable

                mDT = CustomFields(g_TableName)

                For Each dr In mDT.Rows
                    If dr("dataType") = "A" Then
                        Select Case dr("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)

                                If Trim(mFieldsUDF) = "" Then
                                    mFieldsUDF = "U_" & dr("aliasID") & " = '" & Trim(EscapeSqlText(txt.Text)) & "',"
                                Else
                                    mFieldsUDF = mFieldsUDF & "U_" & dr("aliasID") & " = '" & Trim(EscapeSqlText(txt.Text)) & "',"
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)

                                If Trim(mFieldsUDF) = "" Then
                                    mFieldsUDF = "U_" & dr("aliasID") & " = '" & Trim(EscapeSqlText(cbo.SelectedValue)) & "',"
                                Else
                                    mFieldsUDF = mFieldsUDF & "U_" & dr("aliasID") & " = '" & Trim(EscapeSqlText(cbo.SelectedValue)) & "',"
                                End If
                        End Select
                    Else
                        If dr("dataType") = "N" Then
                            Select Case dr("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)

                                    If IsNumeric(txt.Text) Then
                                        If Trim(mFieldsUDF) = "" Then
                                            mFieldsUDF = "U_" & dr("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                        Else
                                            mFieldsUDF = mFieldsUDF & "U_" & dr("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                    If IsNumeric(cbo.SelectedValue) Then
                                        If Trim(mFieldsUDF) = "" Then
                                            mFieldsUDF = "U_" & dr("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                        Else
                                            mFieldsUDF = mFieldsUDF & "U_" & dr("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                        End If
                    End If
                Next


                ' Every save resets onhold to '0' and stamps dtlastModified and
                ' lastModifiedByUser. The quantity CDbl calls cannot fail on text because
                ' ValidateFields has already replaced non-numeric entries with "1".
                mQuery = "Update item set  " & _
                         "  itmnme = '" & Trim(EscapeSqlText(txtDescription.Text)) & "', " & _
                         "  foreignName = '" & Trim(EscapeSqlText(txtForeignDescription.Text)) & "', " & _
                         "  itmsgrpcod = '" & Trim(EscapeSqlText(cboItemGroup.SelectedValue)) & "', " & _
                         "  itmsgrpnam = '" & Trim(EscapeSqlText(cboItemGroup.SelectedItem.Text)) & "', " & _
                         "  firmcode = '" & Trim(EscapeSqlText(cbomanufacturer.SelectedValue)) & "', " & _
                         "  firmname = '" & Trim(EscapeSqlText(cbomanufacturer.SelectedItem.Text)) & "', " & _
                         "  itemType = '" & Trim(EscapeSqlText(cboItemType.SelectedValue)) & "', " & _
                         "  invntItem = '" & IIf(chkInventoryItem.Checked, 1, 0) & "', " & _
                         "  salesItem = '" & IIf(chkSalesItem.Checked, 1, 0) & "', " & _
                         "  purchaseItem = '" & IIf(chkPurchaseItem.Checked, 1, 0) & "', " & _
                         "  manageItemBy = '" & Trim(EscapeSqlText(cboManagedBy.SelectedValue)) & "', " & _
                         "  managementMethod = '" & Trim(EscapeSqlText(cboManagementMethod.SelectedValue)) & "', " & _
                         "  issuePrimarilyBy = '" & Trim(EscapeSqlText(cboIssuePrimarilyBy.SelectedValue)) & "', " & _
                         "  salesUoM = '" & Trim(EscapeSqlText(cboUoMSales.SelectedValue)) & "', " & _
                         "  purchasingUoM = '" & Trim(EscapeSqlText(cboUoMPurchasing.SelectedValue)) & "', " & _
                         "  inventoryUoM = '" & Trim(EscapeSqlText(cboUoMInventory.SelectedValue)) & "', " & _
                         "  onhold = '0', " & _
                         "  planningMethod = '" & Trim(EscapeSqlText(cboPlanningMethod.SelectedValue)) & "', " & _
                         "  procurementMethod = '" & Trim(EscapeSqlText(cboProcurementMethod.SelectedValue)) & "', " & _
                         "  WarrntTmpl = '" & Trim(EscapeSqlText(cboWarrantyTemplate.SelectedValue)) & "', " & _
                         "  barcode = '" & Trim(EscapeSqlText(txtBarcode.Text)) & "', " & _
                         "  numinbuy = '" & CDbl(txtNumInBuy.Text) & "', " & _
                         "  numinsales = '" & CDbl(txtNumInSales.Text) & "', " & _
                         "  senCitizenDiscount = '" & IIf(chkSenior.Checked, 1, 0) & "', " & _
                         "  pwdDiscount = '" & IIf(chkPWD.Checked, 1, 0) & "', " & _
                         "  promoDiscount = '" & IIf(chkPromo.Checked, 1, 0) & "', " & _
                         "  prefVendor = '" & Trim(EscapeSqlText(cboVendor.SelectedValue)) & "', " & _
                         mFieldsUDF & _
                         "  dtlastModified = now(), " & _
                         "  lastModifiedByUser = '" & EscapeSqlText(Session("usercd")) & "', " & _
                         "  isVatable = " & IIf(chkVatableItem.Checked, 1, 0) & " " & _
                         "Where itmcode= '" & Trim(EscapeSqlText(txtCode.Text)) & "'"
            End If

            ' The success popup is registered before the reload, and only one "Alert" script is
            ' kept per request, so it is the message the user sees.
            Try
                oBase.RunSQL(mQuery, Session("dbName"))
                ShowPopupMessage("Record Successfully Updated!", "Saved!")

                EnableFields(False)
                ' Storing the code makes the page treat the record as existing from now on: the
                ' next Save becomes an UPDATE and Delete targets it. ViewData then reloads what
                ' the database actually holds.
                Session("code") = txtCode.Text

                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnDelete.Visible = True
                btnAddNew.Visible = True

            Catch ex As Exception
                ' On failure the page stays in edit mode and Session("code") is unchanged, so a
                ' new item can be retried as an INSERT.
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Error")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Checks run in this order: the code and description are required, then non-numeric price and
    ''' quantity boxes are quietly replaced with defaults, then an item group is required. Last, a
    ''' new code is rejected if it already exists. The defaults are written even when a later check
    ''' returns False, so "abc" in txtNumInBuy becomes "1".
    ''' </summary>
    Public Function ValidateFields() As Boolean

        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code")
            txtCode.Focus()
            Return False
        ElseIf Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter a description", "No Description")
            txtDescription.Focus()
            Return False
        End If

        If Not IsNumeric(txtUnitPrice.Text) Then
            txtUnitPrice.Text = "0"
        End If

        If Not IsNumeric(txtLastPurcahsePrice.Text) Then
            txtLastPurcahsePrice.Text = "0"
        End If

        If Not IsNumeric(txtNumInBuy.Text) Then
            txtNumInBuy.Text = "1"
        End If

        If Not IsNumeric(txtNumInSales.Text) Then
            txtNumInSales.Text = "1"
        End If

        ' Index 0 is the blank row that PopulateItemGroup sorts first.
        If cboItemGroup.SelectedIndex = 0 Then
            ShowPopupMessage("Please select item group", "No Item Group")
            Return False
        End If

        Dim DT As New DataTable
        Dim mQuery As String = ""
        Dim oBase As New BasePage

        ' txtCode is enabled only for new items, because LoadData and btnEdit_Click disable it for
        ' existing ones; only new codes are checked for duplicates.
        If txtCode.Enabled = True Then
            mQuery = "select itmcode " & _
                       "From item " & _
                       "Where itmcode='" & EscapeSqlText(Trim(txtCode.Text)) & "'"

            DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

            If DT.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Switches to new-item mode. Session("code") is cleared first so that PopulateList no longer
    ''' shows the previous item's balances, and CheckIfHasSerial inside EnableFields returns False,
    ''' which leaves the management fields editable.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("code") = ""
        ClearFields()
        PopulateList()
        EnableFields(True)

        chkInventoryItem.Checked = True
        chkSalesItem.Checked = True
        chkPurchaseItem.Checked = True

        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Registers a client call AlertMessage(heading, message) with both arguments wrapped in single
    ''' quotes, which is why callers strip apostrophes. The type and key are fixed, and
    ''' ScriptManager ignores a second block with the same type and key, so only the first message
    ''' of a request appears.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Alert", String.Format("AlertMessage('{0}', '{1}');", messageHeading, message), True)
    End Sub

    ''' <summary>
    ''' Soft-deletes the current item by setting isactive to 0 and recording who deleted it and
    ''' when. The query reads Session("code") before the session is cleared, and the page then
    ''' returns to the list.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim mQuery As String = ""
        Dim oBase As New BasePage

        mQuery = "Update item set  " & _
                    "  isactive = 0, " & _
                    "  dtDeleted = now(), " & _
                    "  deletedByUser = '" & EscapeSqlText(Session("usercd")) & "' " & _
                    "Where itmcode = '" & EscapeSqlText(Trim(Session("code"))) & "'"

        Session("code") = ""

        oBase.RunSQL(mQuery, Session("dbName"))

        Response.Redirect("ItemListForm.aspx")
    End Sub

#End Region

#Region "Form Code - Conversion"

    ''' <summary>
    ''' Fills the alternative UoM list and the three item UoM lists from one query, each with a
    ''' leading blank entry. Index 0 therefore means "none", which btnAddConversion_Click and
    ''' ClearFields rely on.
    ''' </summary>
    Public Sub PopulateAltUoM()
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "select UoMCode, " & _
                       "UoMName " & _
                "from UoM where isActive=1 " & _
                "Order by UoMName "

        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        cboAltUoM.Items.Clear()
        cboUoMInventory.Items.Clear()
        cboUoMPurchasing.Items.Clear()
        cboUoMSales.Items.Clear()

        cboAltUoM.Items.Add(New ListItem("", ""))
        cboUoMInventory.Items.Add(New ListItem("", ""))
        cboUoMPurchasing.Items.Add(New ListItem("", ""))
        cboUoMSales.Items.Add(New ListItem("", ""))

        For Each dr In DT.Rows
            cboAltUoM.Items.Add(New ListItem(dr("UoMName"), dr("UoMCode")))
            cboUoMInventory.Items.Add(New ListItem(dr("UoMName"), dr("UoMCode")))
            cboUoMPurchasing.Items.Add(New ListItem(dr("UoMName"), dr("UoMCode")))
            cboUoMSales.Items.Add(New ListItem(dr("UoMName"), dr("UoMCode")))
        Next
    End Sub

    ''' <summary>
    ''' Saves one UoM conversion row holding the chosen alternative UoM code and quantity plus the
    ''' base UoM text and quantity. For example, 1 BOX = 12 PCS stores altUoMUnit 1 and baseUoMUnit
    ''' 12. A base quantity that is blank or exactly "0" is rejected before any query.
    ''' </summary>
    Protected Sub btnAddConversion_Click(sender As Object, e As EventArgs) Handles btnAddConversion.Click
        If cboAltUoM.SelectedIndex = 0 Then
            ShowPopupMessage("Please select an alternative UoM.", "No Alt. UoM")
            Exit Sub
        End If

        If Trim(txtBaseQty.Text) = "" Or Trim(txtBaseQty.Text) = "0" Then
            ShowPopupMessage("Please enter based qty.", "No based qty")
            Exit Sub
        End If

        Dim mQuery As String = ""
        Dim oBase As New BasePage

        ' CDbl on a non-numeric quantity throws inside the Try, so the user gets the conversion
        ' error text as a popup and nothing is inserted.
        Try
            mQuery = "Insert Into uomconversion (altUoMCode, altUoMUnit, baseUoMCode, baseUoMUnit ) " & _
                     "Values ('" & EscapeSqlText(cboAltUoM.SelectedValue) & "', '" & CDbl(txtAltQty.Text) & "', " & _
                     "'" & EscapeSqlText(Trim(txtBaseUoM.Text)) & "', '" & CDbl(txtBaseQty.Text) & "' )"

            oBase.RunSQL(mQuery, Session("dbName"))
            ShowPopupMessage("UoM Conversion successfully saved", "Saved!")

            trUoMConversion.Style("display") = "none"
        Catch ex As Exception
            ShowPopupMessage(Replace(ex.Message, "'", ""), "Error!")
        End Try

    End Sub

#End Region

#Region "Form Code - 2"

    ''' <summary>
    ''' Handler with no Handles clause; its sender must be a LinkButton whose CommandArgument reads
    ''' "warehouse;flag", such as "W1;1". Flag 1 lists open sales orders that commit the item in
    ''' that warehouse, and any other number lists open purchase orders. A non-numeric flag makes
    ''' CDbl throw.
    ''' </summary>
    Public Sub LoadDetails(sender As Object, e As EventArgs)
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""
        Dim whse As String = ""

        Dim mCmdArg As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString.Split(";"c)

        whse = mCmdArg(0)
        wrHseCode.InnerText = "Warehouse - " & whse

        If CDbl(mCmdArg(1)) = 1 Then
            hDetails.InnerText = "Committed"

            ' Open quantity is summed per order, so an order with two lines of 3 and 4 for this
            ' item and warehouse shows one row of 7. The item code comes from txtCode, not the
            ' session.
            mQuery = "SELECT sol.transno, " & _
                   "       SUM(sol.openqty) AS openqty, " & _
                   "       DATE_FORMAT(soh.deliveryDate, '%M %d, %Y') AS deliveryDate, " & _
                   "       cust.customername AS BPName " & _
                   "FROM salesorderl sol " & _
                   "LEFT JOIN salesorderh soh ON sol.transno = soh.transno " & _
                   "LEFT JOIN customer cust ON soh.customercode = cust.code " & _
                   "WHERE sol.wrhse = '" & EscapeSqlText(whse) & "' " & _
                   "  AND sol.openqty > 0 " & _
                   "  AND sol.itemcd = '" & EscapeSqlText(txtCode.Text) & "' " & _
                   "  AND soh.status = 'Open' " & _
                   "GROUP BY sol.transno, soh.deliveryDate, cust.customername "
        Else
            hDetails.InnerText = "On Order"

            mQuery = "SELECT pol.transno, " & _
                   "       SUM(pol.openqty) AS openqty, " & _
                   "       DATE_FORMAT(poh.deliveryDate, '%M %d, %Y') AS deliveryDate, " & _
                   "       ven.vendorname AS BPName " & _
                   "FROM purchaseorderl pol " & _
                   "LEFT JOIN purchaseorderh poh ON pol.transno = poh.transno " & _
                   "LEFT JOIN vendor ven ON poh.vendorcode = ven.code " & _
                   "WHERE pol.wrhse = '" & EscapeSqlText(whse) & "' " & _
                   "  AND pol.openqty > 0 " & _
                   "  AND pol.itemcd = '" & EscapeSqlText(txtCode.Text) & "' " & _
                   "  AND poh.status = 'Open' " & _
                   "GROUP BY pol.transno, poh.deliveryDate, ven.vendorname "
        End If

        ' Binds the detail grid and then calls the client ShowDetails function, under its own
        ' "Popup" script key, to open the popup.
        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))
        gvDataList.DataSource = DT
        gvDataList.DataBind()
        gvDataList.Visible = True

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup", "ShowDetails();", True)
    End Sub

#End Region

#Region "UDF"

    ''' <summary>
    ''' The custom controls are created during Init on every request, before view state and posted
    ''' values are loaded, so on postback they get back their values and can be read by the Save and
    ''' Edit handlers. They are skipped when no database is set in the session.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub

    ''' <summary>
    ''' Builds one form-group div per active custom field, holding a label and an input. The IDs
    ''' myDiv, lblU_, txtU_ and cboU_ plus aliasID are what the other methods look up later. With no
    ''' fields, the UDF cell is hidden and the main cell takes the full width.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim DT As New DataTable
        Dim mQuery As String = ""

        DT = CustomFields(g_TableName)

        If DT.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each dr In DT.Rows
            Dim div = New HtmlGenericControl("div")
            div.ID = "myDiv" & dr("aliasID")
            div.Attributes.Add("class", "form-group")

            Dim lbl = New Label
            lbl.ID = "lblU_" & dr("aliasID") & ""
            lbl.Text = dr("descr")
            lbl.Attributes.Add("for", "txtU_" & dr("aliasID"))
            div.Controls.Add(lbl)

            ' Validation type N gets a text box whose mode depends on the data type: A is
            ' single-line, T is multi-line, N is an HTML number input, and D is a date or time
            ' input chosen by structuretype, defaulting to date. Type V gets a drop-down filled
            ' from UDF1. Any other type gets only the label.
            Select Case dr("validationType")
                Case "N"
                    Dim txt As TextBox = New TextBox
                    txt.ID = "txtU_" & dr("aliasID") & ""
                    txt.CssClass = "form-control"
                    txt.Text = ""

                    Select Case dr("datatype")
                        Case "A"
                            txt.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txt.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txt.Attributes.Add("type", "number")
                        Case "D"
                            Select Case dr("structuretype")
                                Case "D"
                                    txt.Attributes.Add("type", "date")
                                Case "T"
                                    txt.Attributes.Add("type", "time")
                                Case Else
                                    txt.Attributes.Add("type", "date")
                            End Select
                    End Select

                    div.Controls.Add(txt)
                Case "V"
                    Dim cbo As DropDownList = New DropDownList

                    cbo.ID = "cboU_" & dr("aliasID")

                    ' The options come from the field's own tableID and FieldID, and the first
                    ' option is preselected.
                    PopulateDropDownUDF(cbo, dr("tableID"), dr("FieldID"))
                    cbo.CssClass = "form-control"
                    cbo.SelectedIndex = 0

                    div.Controls.Add(cbo)

            End Select

            pnlUDF.Controls.Add(div)
        Next

    End Sub

    ''' <summary>
    ''' Returns the active OUDF rows for one table: id, alias, description, data type, structure,
    ''' size, validation type and nullability. Each caller runs this query anew and assumes it
    ''' returns the same rows that CreateHeaderUDF used to build the controls earlier in the same
    ''' request.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "Select tableID, " & _
                           "fieldID, " & _
                           "aliasID, " & _
                           "descr, " & _
                           "datatype, " & _
                           "structureType, " & _
                           "typeSize, " & _
                           "validationType, " & _
                           "isActive, " & _
                           "notNull from OUDF Where isActive = 1 " & _
                           "   And tableID = '" & EscapeSqlText(tableID) & "' "

        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        Return DT
    End Function

    ''' <summary>
    ''' Replaces the list's items with the UDF1 values for one custom field, ordered by indexID;
    ''' descr is shown and fldvalue is the value that gets saved.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim DT As New DataTable
        Dim oBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "select fldvalue, " & _
                       "descr from UDF1 where tableID='" & EscapeSqlText(tableID) & "' " & _
                "   and fieldID = '" & EscapeSqlText(fieldID) & "' " & _
                "Order by indexID "

        DT = oBase.GetSQLQuery(mQuery, Session("dbName"))

        cboUDF.Items.Clear()

        For Each dr In DT.Rows
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next

    End Sub

#End Region

End Class
