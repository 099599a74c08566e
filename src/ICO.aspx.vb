Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports MySql.Data.MySqlClient
Imports System.Data
Imports QCore
''' <summary>
''' Builds a vendor reorder worksheet from the last three months of invoice or sales-order lines,
''' saves it as an ICO draft, and then copies it into a purchase order. The user picks a type, then
''' a vendor (gvCustomerList), then a week buffer, and presses Ok. PopulateList computes per-item
''' stock and suggestion figures into gvList, and the user can edit, recompute or remove rows.
''' InsertICO writes icoh/icol under a DRAFT-ICO number, and SaveDraftDocument turns that into
''' purchaseorderh/purchaseorderl under a PO number and relinks the ICO rows. State moves between
''' postbacks through hidden text boxes (hiddenCustomerCode, Editmode, txtweekbuffer, txtPoTransNo)
''' and through Session values for the database, branch and user.
''' </summary>
Public Class ICO
    Inherits System.Web.UI.Page

    Private QUserAccess As New QAccess.UserAccess
    ''' <summary>
    ''' Returns an empty string for non-numeric text; otherwise parses it with CDbl and formats it
    ''' with the composite format string kept in Session("Q_FormatQty"). For example, a session
    ''' value of "{0:N2}" would turn "1234.5" into "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mTemp As String = ""

        If IsNumeric(iValue) Then
            mTemp = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        DisplayQty = mTemp

    End Function

    ''' <summary>
    ''' Formats a price with the format string in Session("Q_FormatPrice"), the same way DisplayQty
    ''' formats quantities.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mTemp As String = ""

        If IsNumeric(iValue) Then
            mTemp = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        DisplayPrice = mTemp

    End Function

    ''' <summary>
    ''' Formats a percentage with the format string in Session("Q_FormatPercent"), following the
    ''' same pattern as the other Display helpers.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mTemp As String = ""

        If IsNumeric(iValue) Then
            mTemp = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        DisplayPercent = mTemp

    End Function

    ''' <summary>
    ''' Without a user code in Session, the page sends the browser to the login form.
    ''' Response.Redirect with the default endResponse ends the request there, so the master-page
    ''' labels below are filled only for logged-in users.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' One Label variable is pointed in turn at four labels on the master page, each found by
        ' ID, and each gets its text from Session or from the title argument.
        Dim lblNm As New Label
        lblNm = Me.Page.Master.FindControl("lblName")
        lblNm.Text = Session("usernm")
        lblNm = Me.Page.Master.FindControl("lblBranch")
        lblNm.Text = Session("brnme")
        lblNm = Me.Page.Master.FindControl("lblDepartment")
        lblNm.Text = Session("departmentName")
        lblNm = Me.Page.Master.FindControl("lblModule")
        lblNm.Text = mTitle
    End Sub


    ''' <summary>
    ''' Runs on every request, postbacks included, and before any button handler. It locks the
    ''' grid's edit boxes first, so a later handler such as btnEditList_Click decides whether they
    ''' end up enabled.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        EnableDisableGvList(False)
        ' For a DropDownList, Text is the selected value. The "All" item has value "", so the
        ' warehouse list is rebuilt on first load and on every postback while "All" is selected.
        ' Once a specific warehouse is chosen, the list and the choice survive through ViewState.
        If cboWarehouse.Text = "" Then
            Call PopulateWarehouse()
        End If
    End Sub

    ''' <summary>
    ''' Keeps a sort direction in ViewState so it survives postbacks. It reads back as "ASC" until
    ''' something stores a value.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the grid by calling PopulateList with the sort expression of the clicked column
    ''' header.
    ''' </summary>
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub

    ''' <summary>
    ''' Reloads an ICO already saved this month for the selected vendor, instead of computing a new
    ''' worksheet. It is called from OnSelectedCustomerIndexChanged when a matching icoh header
    ''' exists. After loading, it locks the page so that only For Approval stays available.
    ''' </summary>
    Sub PopulateListExits(Optional ByVal sortExpression As String = Nothing)
        Dim objWSDL As New BasePage
        Dim mdt As New DataTable
        Dim mDtList As New DataTable
        Dim mSQLQuery As String = ""
        Dim custId As String
        custId = hiddenCustomerCode.Text
        Dim weekBuffer As String
        weekBuffer = txtweekbuffer.Text
        Dim type As String
        type = selectType.Text
        ' The aliases match the column names PopulateList produces, so the same gvList templates
        ' can bind stored icol lines. The month test compares only the month name from '%M'. In
        ' any March, for example, a header added in March of another year also matches.
        mSQLQuery = "select B.itemCode as itmCode, " &
                          " A.doctype, " &
                          " A.remarks, " &
                          " A.totalBeforeDiscount, " &
                          " A.totalPaymentDue, " &
                          " A.paymentTerms, " &
                          " A.currencyCode, " &
                          " A.discount, " &
                          " ifnull(A.freight, 0) as freight, " &
                          " A.tax, " &
                          " B.itemsPerUnit As pack, " &
                          " B.bufferLine As buffer, " &
                          " B.Onhand as onhand, " &
                          " B.onOrder, " &
                          " B.isCommitted as isComitted, " &
                          " B.TotalInventory as invntItem, " &
                          " B.aveWeeklySales3mnths as AveSales, " &
                          " B.suggestedorderPcs as suggsOrdpcs, " &
                          " B.suggestedOrderUoM as suggsOrdcse, " &
                          " B.weeksSupply as weeksSply, " &
                          " B.overStock as OvrStock, " &
                          " A.weekBuffer, " &
                          " A.TransNo, " &
                          " A.transDate, B.serno, B.itemnm, B.unitPrice, ifnull(B.bomID, '') as bomID, B.wrhse, B.UoMCode, B.basedfrom, B.basedTransNo, B.currencyCode, B.exchangeRate, B.discount, B.inventoryUoM, B.itemsPerUnit, B.taxCode, B.taxAmount, B.lineTotalLocal, B.lineCurrency, B.lineTotalForeign, B.OcrCode, B.OcrCode2, B.OcrCode3, B.OcrCode4, B.OcrCode5, ifnull(B.lineNum, 0) as lineNum,B.itemsPerUnit " &
                          "    from icoh A Left Join icol B ON a.transNo = B.transNO Where vendorCode = '" & MySqlHelper.EscapeString(hiddenCustomerCode.Text) & "' And Date_format(A.dtAdded, '%M') = Date_Format(now(), '%M') "
        ' BasePage.GetSQLQuery runs the text against the database named in Session("dbName") and
        ' returns the rows as a DataTable.
        mdt = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))
        gvList.DataSource = mdt
        gvList.DataBind()
        ' Only the first row is read, because header fields repeat on every joined line. With no
        ' rows the text boxes keep whatever they held before.
        For Each row In mdt.Rows
            ' The stored TransNo goes into txtPoTransNo, and SaveDraftDocument later reads it as
            ' the ICO number to copy from.
            txtPoTransNo.Text = row("TransNo")
            txttransdate.Text = row("transDate")
            txtweekbuffer.Text = row("weekBuffer")
            doctype.Text = row("docType")
            remarks.Text = row("remarks")
            totalBeforeDiscount.Text = row("totalBeforeDiscount")
            totalPaymentDue.Text = row("totalPaymentDue")
            paymentTerms.Text = row("paymentTerms")
            currencyCode.Text = row("currencyCode")
            discount.Text = row("discount")
            freight.Text = row("freight")
            tax.Text = row("tax")
            Exit For
        Next

        ' A loaded ICO is read-only here. For Approval is offered, while Save, row removal, the
        ' filters and the vendor search link are switched off.
        btnForApproval.Visible = True
        btnForApproval.Enabled = True
        btnsave.Enabled = False
        Call EnableDisableGvList(False)
        selectType.Enabled = False
        lnkSearchCustomer.Visible = False
        cboWarehouse.Enabled = False
        cboManufacturer.Enabled = False
        btnRemoveRow.Enabled = False
    End Sub

    ''' <summary>
    ''' Builds the worksheet in one of two modes chosen by the hidden Editmode text. When it is
    ''' empty, one grouped query returns every matching item. When it is "EditModeOn", the query is
    ''' rerun once per grid row with that row's edited buffer and suggested pieces, and the results
    ''' are merged. With no type selected it only shows a warning, and the grid and buttons are left
    ''' unchanged.
    ''' </summary>
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim objWSDL As New BasePage
        Dim mdt As New DataTable
        Dim mDtList As New DataTable
        Dim mSQLQuery As String = ""
        Dim custId As String
        ' These page values are passed through MySqlHelper.EscapeString because they are pasted
        ' into quoted SQL literals.
        custId = MySqlHelper.EscapeString(hiddenCustomerCode.Text)
        Dim weekBuffer As String
        weekBuffer = MySqlHelper.EscapeString(txtweekbuffer.Text)
        Dim type As String
        type = selectType.Text
        Dim editmodeText As String
        editmodeText = Editmode.Text
        Dim cboValue As String
        cboValue = MySqlHelper.EscapeString(cboWarehouse.SelectedValue)

        If type = "" Then
            ShowPopupMessage("Please Select Type:", "Warning")
        Else

            ' Editmode is set to "EditModeOn" by btnEditList_Click and reset to "" by
            ' btnweeksbuffer_Click.
            If editmodeText = "" Then

                ' The type text must match these exact literals, spelling included. Any other
                ' non-empty type leaves mSQLQuery as "" when it reaches GetSQLQuery. The week
                ' buffer is pasted in as a quoted string, and MySQL turns it into a number in
                ' arithmetic, so '3' acts as 3 and non-numeric text acts as 0.
                If type = "A/R Invioce" Then
                    'Based on A/R Invoice
                    mSQLQuery = "select A.itmCode, " &
                            "       B.serno, " &
                            "       B.itemnm, " &
                            "       A.unitPrice, " &
                            "       ifnull(A.bomID, '') as bomID, " &
                            "       B.wrhse, " &
                            "       B.UoMCode, " &
                            "       B.basedfrom, " &
                            "       B.basedTransNo, " &
                            "       B.currencyCode, " &
                            "       B.exchangeRate, " &
                            "       B.discount, " &
                            "       B.inventoryUoM, " &
                            "       B.itemsPerUnit, " &
                            "       B.taxCode, " &
                            "       B.taxAmount, " &
                            "       B.lineTotalLocal, " &
                            "       B.lineCurrency, " &
                            "       B.lineTotalForeign, " &
                            "       B.OcrCode, " &
                            "       B.OcrCode2, " &
                            "       B.OcrCode3, " &
                            "       B.OcrCode4, " &
                            "       B.OcrCode5, " &
                            "       ifnull(B.lineNum, 0) as lineNum,      " &
                            " B.itemsPerUnit    , " &
                            "       C.doctype, " &
                            "       C.remarks, " &
                            "       C.totalBeforeDiscount, " &
                            "       C.totalPaymentDue, " &
                            "       C.paymentTerms, " &
                            "       C.discount, " &
                            "       ifnull(C.freight, 0) as freight, " &
                            "       C.tax, " &
                            "       A.inventoryUoM/A.NumInBuy as pack,  " &
                            "        '" & Trim(weekBuffer) & "' as buffer, " &
                            "      Case when SUM(d.onHand) = '' then 0 " &
                            "           when SUM(d.onHand) is null then 0 else SUM(d.onhand) end as onhand, " &
                            "      Case when SUM(d.isComitted) = '' then 0 " &
                            "            when SUM(d.isComitted) is null then 0 else SUM(d.isComitted) end as isComitted  , " &
                            "      Case when SUM(d.onOrder) = '' then 0 " &
                            "             when SUM(d.onOrder) is null then 0 else SUM(d.onOrder) end as onOrder, " &
                            "       C.transNo, " &
                            "      Case when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) = '' then 0 " &
                            "           when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) is null then 0 else (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) end as  invntItem, " &
                            "       SUM(B.QTY)/4 as AveSales, " &
                            "       CASE when ((SUM(B.QTY)/4)/4)*'" & Trim(weekBuffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) < 0 then 0 " &
                            "            when ((SUM(B.QTY)/4)/4)*'" & Trim(weekBuffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) is null then 0 " &
                            "            else ROUND(((SUM(B.QTY)/4)/4)*'" & Trim(weekBuffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0),0) End as suggsOrdpcs, " &
                            "       A.purchasingUoM  as suggsOrdcse, " &
                            "      Case when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) is null then 0 " &
                            "           when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) < 0 then 0 " &
                            "           when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) = '' then 0 " &
                            "           else ROUND(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4),0) END as weeksSply, " &
                            "      Case when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ) < 0 then 0 " &
                            "           when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ) is null then 0 " &
                            "           when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ) = '' then 0" &
                            "           else ROUND(((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ),0) END as OvrStock " &
                             "From item A " &
                             "LEFT JOIN invoicel B ON A.itmCode = B.itemcd " &
                             "LEFT JOIN invoiceh C ON B.transNo = C.transNo " &
                             "LEFT JOIN itembranch D on A.itmcode =  D.itemCode " &
                             " where PrefVendor like '%" & Trim(custId) & "%'  " &
                             "  and documentDate BETWEEN DATE_SUB(NOW(), INTERVAL 3 MONTH) AND NOW() " &
                             "   and isActive = 1 "

                    ' Worked figures for one item: SUM(B.QTY)=176 gives AveSales 44 and a weekly
                    ' rate of 44/4=11. With buffer 3 the target is 33. Inventory 12 on hand + 5 on
                    ' order - 2 committed = 15, so suggsOrdpcs = 33-15 = 18, and weeksSply =
                    ' ROUND(15/11) = 1. In OvrStock the inventory terms and the rate*buffer terms
                    ' cancel, so here it comes out as zero.
                    If cboManufacturer.SelectedValue = "" Then
                        'Do nothing
                    Else
                        mSQLQuery += "and firmcode = '" & MySqlHelper.EscapeString(cboManufacturer.SelectedValue) & "' "
                    End If

                    ' A zero weekly rate makes the weeksSply division NULL in MySQL, which the IS
                    ' NULL branch turns into 0. Comparing a number with '' converts '' to 0, so
                    ' the = '' branches match results equal to zero.
                    If cboValue = "" Then
                        'Do nothing
                    Else
                        mSQLQuery += "And D.warehouse = '" & cboValue & "' "
                    End If

                    ' Groups by the line's item code, giving one worksheet row per item. Columns
                    ' outside the aggregates (serno, header fields and so on) rely on MySQL taking
                    ' one row's value per group, which it does when ONLY_FULL_GROUP_BY is not in
                    ' effect.
                    mSQLQuery += "GROUP BY B.ITEMCD Order by itmCode "

                ElseIf type = "Sales Order" Then
                    'Based on sales Order
                    mSQLQuery = "select A.itmCode, " &
                            "       B.serno, " &
                            "       B.itemnm, " &
                            "       A.unitPrice, " &
                            "       ifnull(A.bomID, '') as bomID, " &
                            "       B.wrhse, " &
                            "       B.UoMCode, " &
                            "       B.basedfrom, " &
                            "       B.basedTransNo, " &
                            "       B.currencyCode, " &
                            "       B.exchangeRate, " &
                            "       B.discount, " &
                            "       B.inventoryUoM, " &
                            "       B.itemsPerUnit, " &
                            "       B.taxCode, " &
                            "       B.taxAmount, " &
                            "       B.lineTotalLocal, " &
                            "       B.lineCurrency, " &
                            "       B.lineTotalForeign, " &
                            "       B.OcrCode, " &
                            "       B.OcrCode2, " &
                            "       B.OcrCode3, " &
                            "       B.OcrCode4, " &
                            "       B.OcrCode5, " &
                            "       ifnull(B.lineNum, 0) as lineNum,      " &
                            " B.itemsPerUnit    , " &
                            "       C.doctype, " &
                            "       C.remarks, " &
                            "       C.totalBeforeDiscount, " &
                            "       C.totalPaymentDue, " &
                            "       C.paymentTerms, " &
                            "       C.discount, " &
                            "       ifnull(C.freight, 0) as freight, " &
                            "       C.tax, " &
                            "       A.inventoryUoM/A.NumInBuy as pack,  " &
                            "        '" & Trim(weekBuffer) & "' as buffer, " &
                            "      Case when SUM(d.onHand) = '' then 0 " &
                            "           when SUM(d.onHand) is null then 0 else SUM(d.onhand) end as onhand, " &
                            "      Case when SUM(d.isComitted) = '' then 0 " &
                            "            when SUM(d.isComitted) is null then 0 else SUM(d.isComitted) end as isComitted  , " &
                            "      Case when SUM(d.onOrder) = '' then 0 " &
                            "             when SUM(d.onOrder) is null then 0 else SUM(d.onOrder) end as onOrder, " &
                            "       C.transNo, " &
                            "      Case when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) = '' then 0 " &
                            "           when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) is null then 0 else (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) end as  invntItem, " &
                            "       SUM(B.QTY)/4 as AveSales, " &
                            "       CASE when ((SUM(B.QTY)/4)/4)*'" & Trim(weekBuffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) < 0 then 0 " &
                            "            when ((SUM(B.QTY)/4)/4)*'" & Trim(weekBuffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) is null then 0 " &
                            "            else ROUND(((SUM(B.QTY)/4)/4)*'" & Trim(weekBuffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0),0) End as suggsOrdpcs, " &
                            "       A.purchasingUoM  as suggsOrdcse, " &
                            "      Case when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) is null then 0 " &
                            "           when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) < 0 then 0 " &
                            "           when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) = '' then 0 " &
                            "           else ROUND(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4),0) END as weeksSply, " &
                            "      Case when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ) < 0 then 0 " &
                            "           when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ) is null then 0 " &
                            "           when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ) = '' then 0" &
                            "           else ROUND(((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+((SUM(B.QTY)/4)/4)* '" & Trim(weekBuffer) & "' - ifNull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0)) - ((SUM(B.QTY)/4)/4) * '" & Trim(weekBuffer) & "' ),0) END as OvrStock " &
                             "From item A " &
                             "LEFT JOIN salesorderl B ON A.itmCode = B.itemcd " &
                             "LEFT JOIN salesorderh C ON B.transNo = C.transNo " &
                             "LEFT JOIN itembranch D on A.itmcode =  D.itemCode " &
                             " where PrefVendor like '%" & Trim(custId) & "%'  " &
                             "  and documentDate BETWEEN DATE_SUB(NOW(), INTERVAL 3 MONTH) AND NOW() " &
                             "   and isActive = 1 "

                    ' The sales-order branch builds the same columns and figures as the invoice
                    ' branch, but reads salesorderl/salesorderh. The manufacturer list's "ALL"
                    ' entry has value "", which means no firmcode filter.
                    If cboManufacturer.SelectedValue = "" Then
                        'Do nothing
                    Else
                        mSQLQuery += "and firmcode = '" & MySqlHelper.EscapeString(cboManufacturer.SelectedValue) & "' "
                    End If

                    ' The warehouse filter restricts the itembranch rows, so on-hand, on-order and
                    ' committed totals cover only that warehouse.
                    If cboValue = "" Then
                        'Do nothing
                    Else
                        mSQLQuery += "And D.warehouse = '" & cboValue & "' "
                    End If

                    mSQLQuery += "GROUP BY B.ITEMCD Order by itmCode "
                End If

                ' In normal mode the whole worksheet arrives in one result. The header text boxes
                ' are then filled from its first row, and later saves read those boxes.
                mdt = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))
                For Each row In mdt.Rows
                    doctype.Text = row("docType")
                    remarks.Text = row("remarks")
                    totalBeforeDiscount.Text = row("totalBeforeDiscount")
                    totalPaymentDue.Text = row("totalPaymentDue")
                    paymentTerms.Text = row("paymentTerms")
                    currencyCode.Text = row("currencyCode")
                    discount.Text = row("discount")
                    freight.Text = row("freight")
                    tax.Text = row("tax")
                    Exit For
                Next

            ElseIf editmodeText = "EditModeOn" Then

                ' Edit mode walks the rows currently posted back in gvList, so items removed with
                ' btnRemoveRow stay out of the recomputed list. Each row's second cell gives the
                ' item code that the rerun query is pinned to.
                For Each gvRow As GridViewRow In gvList.Rows
                    If gvRow.RowType = DataControlRowType.DataRow Then

                        Dim itmCode As String
                        itmCode = gvRow.Cells(1).Text

                        Dim lblTransNo As Label
                        Dim transNo As String

                        lblTransNo = TryCast(gvRow.Cells(0).FindControl("lblTransNo"), Label)
                        transNo = lblTransNo.Text
                        Dim txtBuffer As TextBox = TryCast(gvRow.Cells(0).FindControl("txtBuffer"), TextBox)
                        Dim suggsOrdpcs As TextBox = TryCast(gvRow.Cells(0).FindControl("txtsuggsOrdpcs"), TextBox)
                        ' In edit mode the row's own buffer box replaces the page-level week
                        ' buffer, so different items can use different buffers.
                        Dim buffer As String = MySqlHelper.EscapeString(txtBuffer.Text)
                        Dim suggsordpcs1 As String = MySqlHelper.EscapeString(suggsOrdpcs.Text)
                        ' Here suggsOrdpcs is still computed from the buffer. The user's typed
                        ' pieces only enter OvrStock, as inventory + typed - rate*buffer. Example:
                        ' rate 11, buffer 4, inventory 15 gives suggsOrdpcs 44-15 = 29, and typing
                        ' 35 gives OvrStock 15+35-44 = 6. A negative result is shown as 0.
                        If type = "A/R Invioce" Then
                            'based On A/R Invoice
                            mSQLQuery = "select A.itmCode, " &
                                               "       B.serno, " &
                                               "       B.itemnm, " &
                                               "       A.unitPrice, " &
                                               "       ifnull(A.bomID, '') as bomID, " &
                                               "       B.wrhse, " &
                                               "       B.UoMCode, " &
                                               "       B.basedfrom, " &
                                               "       B.basedTransNo, " &
                                               "       B.exchangeRate, " &
                                               "       B.discount, " &
                                               "       B.inventoryUoM, " &
                                               "       B.itemsPerUnit, " &
                                               "       B.taxCode, " &
                                               "       B.taxAmount, " &
                                               "       B.lineTotalLocal, " &
                                               "       B.lineCurrency, " &
                                               "       B.lineTotalForeign, " &
                                               "       B.OcrCode, " &
                                               "       B.OcrCode2, " &
                                               "       B.OcrCode3, " &
                                               "       B.OcrCode4, " &
                                               "       B.OcrCode5, " &
                                               "       ifnull(B.lineNum, 0) as lineNum,      " &
                                               " B.itemsPerUnit    , " &
                                               "       A.inventoryUoM/A.NumInBuy as pack,  " &
                                               "        '" & Trim(buffer) & "' as buffer, " &
                                               "       Case when SUM(d.onHand) = '' then 0 " &
                                               "            when SUM(d.onHand) is null then 0 else SUM(d.onhand) end as onhand, " &
                                               "       Case when SUM(d.isComitted) = '' then 0 " &
                                               "             when SUM(d.isComitted) is null then 0 else SUM(d.isComitted) end as isComitted  , " &
                                               "       Case when SUM(d.onOrder) = '' then 0 " &
                                               "              when SUM(d.onOrder) is null then 0 else SUM(d.onOrder) end as onOrder, " &
                                               "       C.transNo, " &
                                               "       C.doctype, " &
                                               "       C.remarks, " &
                                               "       C.totalBeforeDiscount, " &
                                               "       C.totalPaymentDue, " &
                                               "       C.paymentTerms, " &
                                               "       C.currencyCode, " &
                                               "       C.discount, " &
                                               "       ifnull(C.freight, 0) as freight, " &
                                               "       C.tax, " &
                                               "       Case when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) = '' then 0 " &
                                               "            when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) is null then 0 else (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) end as invntItem, " &
                                               "       SUM(B.QTY)/4 as AveSales, " &
                                               "       Case when ((SUM(B.QTY)/4)/4)*'" & Trim(buffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) < 0 then 0 " &
                                               "            when ((SUM(B.QTY)/4)/4)*'" & Trim(buffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) = ''  then 0 " &
                                               "            else ROUND(((SUM(B.QTY)/4)/4)*'" & Trim(buffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0),0) END as suggsOrdpcs, " &
                                               "       A.purchasingUoM  as suggsOrdcse, " &
                                               "       Case when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) Is null then 0 " &
                                               "            when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) < 0 then 0 " &
                                               "            when ((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) = '' then 0 " &
                                               "            else ROUND(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted))/((SUM(B.QTY)/4)/4),0) END as weeksSply,  " &
                                               "       Case when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+ '" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) * '" & Trim(buffer) & "' ) < 0 then 0 " &
                                               "            when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+ '" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) * '" & Trim(buffer) & "' ) is null then 0 " &
                                               "            when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+ '" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) * '" & Trim(buffer) & "' ) = '' then 0 " &
                                               "            else ROUND(((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+ '" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) * '" & Trim(buffer) & "' ),0) END as OvrStock " &
                                                "From item A " &
                                                "LEFT JOIN invoicel B ON A.itmCode = B.itemcd " &
                                                "LEFT JOIN invoiceh C ON B.transNo = C.transNo " &
                                                "LEFT JOIN itembranch D on A.itmcode =  D.itemCode " &
                                                " where PrefVendor like '%" & Trim(custId) & "%'  " &
                                                "  and documentDate BETWEEN DATE_SUB(NOW(), INTERVAL 3 MONTH) AND NOW() " &
                                                "   and isActive = 1 " &
                                                "   and A.itmCode = '" & MySqlHelper.EscapeString(itmCode) & "' "

                            ' Same manufacturer filter as the normal-mode query, applied to this
                            ' single item.
                            If cboManufacturer.SelectedValue = "" Then
                                'Do nothing
                            Else
                                mSQLQuery += "and firmcode = '" & MySqlHelper.EscapeString(cboManufacturer.SelectedValue) & "' "
                            End If

                            If cboValue = "" Then
                                'Do nothing
                            Else
                                mSQLQuery += "And D.warehouse = '" & cboValue & "' "
                            End If

                            mSQLQuery += "GROUP BY B.ITEMCD Order by itmCode "
                        ElseIf type = "Sales Order" Then
                            'based on Sales Order
                            mSQLQuery = "select A.itmCode, " &
                                              "      B.serno, " &
                                              "      B.itemnm, " &
                                              "      A.unitPrice, " &
                                              "      ifnull(A.bomID, '') as bomID, " &
                                              "      B.wrhse, " &
                                              "      B.UoMCode, " &
                                              "      B.basedfrom, " &
                                              "      B.basedTransNo, " &
                                              "      B.exchangeRate, " &
                                              "      B.discount, " &
                                              "      B.inventoryUoM, " &
                                              "      B.itemsPerUnit, " &
                                              "      B.taxCode, " &
                                              "      B.taxAmount, " &
                                              "      B.lineTotalLocal, " &
                                              "      B.lineCurrency, " &
                                              "      B.lineTotalForeign, " &
                                              "      B.OcrCode, " &
                                              "      B.OcrCode2, " &
                                              "      B.OcrCode3, " &
                                              "      B.OcrCode4, " &
                                              "      B.OcrCode5, " &
                                              "      ifnull(B.lineNum, 0) as lineNum,     " &
                                              "B.itemsPerUnit    , " &
                                              "      A.inventoryUoM/A.NumInBuy as pack,  " &
                                              "        '" & Trim(buffer) & "' as buffer, " &
                                              "      Case when SUM(d.onHand) = '' then 0 " &
                                              "           when SUM(d.onHand) is null then 0 else SUM(d.onhand) end as onhand, " &
                                              "      Case when SUM(d.isComitted) = '' then 0 " &
                                              "            when SUM(d.isComitted) is null then 0 else SUM(d.isComitted) end as isComitted  , " &
                                              "      Case when SUM(d.onOrder) = '' then 0 " &
                                              "             when SUM(d.onOrder) is null then 0 else SUM(d.onOrder) end as onOrder, " &
                                              "      C.transNo, " &
                                              "      C.doctype, " &
                                              "      C.remarks, " &
                                              "      C.totalBeforeDiscount, " &
                                              "      C.totalPaymentDue, " &
                                              "      C.paymentTerms, " &
                                              "      C.currencyCode, " &
                                              "      C.discount, " &
                                              "      ifnull(C.freight, 0) as freight, " &
                                              "      C.tax, " &
                                              "      Case when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) = '' then 0 " &
                                              "           when (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) is null then 0 else (SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted) end as invntItem, " &
                                              "      SUM(B.QTY)/4 as AveSales, " &
                                              "       Case when ((SUM(B.QTY)/4)/4)*'" & Trim(buffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) < 0 then 0 " &
                                              "            when ((SUM(B.QTY)/4)/4)*'" & Trim(buffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0) = ''  then 0 " &
                                              "            else ROUND(((SUM(B.QTY)/4)/4)*'" & Trim(buffer) & "' - ifnull((SUM(D.onHand)+SUM(D.onOrder)-SUM(D.isComitted)),0),0) END as suggsOrdpcs, " &
                                              "      A.purchasingUoM  as suggsOrdcse, " &
                                              "      Case when (SUM(D.onHand) + SUM(D.onOrder)- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) is null then 0 " &
                                              "           when (SUM(D.onHand) + SUM(D.onOrder)- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) < 0 then 0 " &
                                              "           when (SUM(D.onHand) + SUM(D.onOrder)- SUM(D.isComitted))/((SUM(B.QTY)/4)/4) = '' then 0 " &
                                              "           else ROUND((SUM(D.onHand) + SUM(D.onOrder)- SUM(D.isComitted))/((SUM(B.QTY)/4)/4),0) END as weeksSply, " &
                                              "      Case when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+'" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) *  '" & Trim(buffer) & "' ) < 0 then 0 " &
                                              "           when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+'" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) *  '" & Trim(buffer) & "' ) is null then 0 " &
                                              "           when ((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+'" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) *  '" & Trim(buffer) & "' ) = '' then 0 " &
                                              "           else ROUND(((ifnull(((SUM(D.onHand) + SUM(D.onOrder))- SUM(D.isComitted)),0)+'" & Trim(suggsordpcs1) & "') - ((SUM(B.QTY)/4)/4) *  '" & Trim(buffer) & "' ),0) END as OvrStock  " &
                                              "From item A " &
                                              "LEFT JOIN salesorderl B ON A.itmCode = B.itemcd " &
                                              "LEFT JOIN salesorderh C ON B.transNo = C.transNo " &
                                              "LEFT JOIN itembranch D on A.itmcode =  D.itemCode " &
                                              "where PrefVendor like '%" & Trim(custId) & "%' And (C.`status`='Open' OR C.`status`='Closed')  " &
                                              "  and documentDate BETWEEN DATE_SUB(NOW(), INTERVAL 3 MONTH) AND NOW() " &
                                              "   and isActive = 1 " &
                                              "   and A.itmCode = '" & MySqlHelper.EscapeString(itmCode) & "' "

                            ' Unlike the invoice path, the sales-order rerun also limits header
                            ' status to Open or Closed.
                            If cboManufacturer.SelectedValue = "" Then
                                'Do nothing
                            Else
                                mSQLQuery += "and firmcode = '" & MySqlHelper.EscapeString(cboManufacturer.SelectedValue) & "' "
                            End If

                            If cboValue = "" Then
                                'Do nothing
                            Else
                                mSQLQuery += "And D.warehouse = '" & cboValue & "' "
                            End If

                            ' The result is still grouped by item, so the per-item rerun returns
                            ' at most one row per item code.
                            mSQLQuery += "GROUP BY B.ITEMCD Order by itmCode "
                        End If
                    End If

                    ' This runs once per grid row. If type matched neither branch, mSQLQuery still
                    ' holds the previous row's text or "".
                    mDtList = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))
                    ' With no primary key on mdt, Merge appends the rows. The first merge also
                    ' gives the empty table its columns.
                    mdt.Merge(mDtList)
                    ' After each merge the header boxes are refilled from mdt's first row, so they
                    ' end up showing the first item that returned a row.
                    For Each row In mdt.Rows
                        doctype.Text = row("docType")
                        remarks.Text = row("remarks")
                        totalBeforeDiscount.Text = row("totalBeforeDiscount")
                        totalPaymentDue.Text = row("totalPaymentDue")
                        paymentTerms.Text = row("paymentTerms")
                        currencyCode.Text = row("currencyCode")
                        discount.Text = row("discount")
                        freight.Text = row("freight")
                        tax.Text = row("tax")
                        Exit For
                    Next

                Next
            End If
            ' The grid is rebound to the new results. In edit mode, an item whose rerun returns no
            ' row drops out of the list. The typed buffer comes back through the buffer column,
            ' and suggsOrdpcs is recomputed.
            btnsave.Enabled = True
            gvList.DataSource = mdt
            gvList.DataBind()
            ' EnableDisableGvList also sets btnEditList to the same state as the rows. The two
            ' lines after it must therefore run after this call, otherwise Edit and Remove would
            ' end up disabled whenever the grid has rows.
            Call EnableDisableGvList(False)
            btnEditList.Enabled = True
            btnRemoveRow.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Adds client-side hover colouring to data rows only, so header, footer and pager rows are
    ''' untouched.
    ''' </summary>
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    ''' <summary>
    ''' Stores the text of the selected row's second and sixth cells in Session under transNo and
    ''' stat, clears Session("EditMode"), and moves to SalesQuotationForm.aspx.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Dim stat As String = gvList.SelectedRow.Cells(5).Text
        Session("transNo") = transNo
        Session("stat") = stat
        Session("EditMode") = ""
        Response.Redirect("SalesQuotationForm.aspx")
    End Sub

    ''' <summary>
    ''' Paging re-runs PopulateList in whichever mode Editmode holds. In edit mode only the rows
    ''' posted from the current page are recomputed.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    ''' <summary>
    ''' Page_Load has already disabled the row boxes for this request, and this handler turns them
    ''' back on. It sets Editmode so the next PopulateList reruns per row. It locks type, vendor,
    ''' warehouse and manufacturer so the rerun uses the same filters as the original list.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Call EnableDisableGvList(True)
        btnOk.Enabled = False
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        Editmode.Text = "EditModeOn"
        selectType.Enabled = False
        lnkSearchCustomer.Visible = False
        cboWarehouse.Enabled = False
        cboManufacturer.Enabled = False

    End Sub

    ''' <summary>
    ''' Switches the buffer and suggested-pieces boxes in each grid row. The two buttons are set
    ''' inside the loop, so with an empty grid they keep their current state. The template boxes are
    ''' found in cell 0 by ID.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each gvRow In gvList.Rows
            Dim buffer, suggsOrdpcs As TextBox
            buffer = TryCast(gvRow.Cells(0).FindControl("txtBuffer"), TextBox)
            suggsOrdpcs = TryCast(gvRow.Cells(0).FindControl("txtsuggsOrdpcs"), TextBox)
            buffer.Enabled = mEnable
            suggsOrdpcs.Enabled = mEnable
            btnApplyChanges.Enabled = mEnable
            btnEditList.Enabled = mEnable
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the edited worksheet. Editmode is still "EditModeOn", so PopulateList reads each
    ''' row's buffer and suggested pieces straight from the grid boxes.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        btnEditList.Enabled = True
        Dim qry As String = ""
        Dim objWSDL As New BasePage
        Dim intBuffer As String
        intBuffer = txtweekbuffer.Text
        Dim hiddencode As String
        hiddencode = hiddenCustomerCode.Text
        Dim mdt As New DataTable

        Dim buffer1 As String
        buffer1 = ""

        Dim itmcode1 As String
        itmcode1 = ""

        Dim cboValue As String
        cboValue = ""

        Dim cbo2 As String
        cbo2 = ""

        Dim lastval As String
        lastval = ""
        Dim suggs_ordpcs1 As String
        suggs_ordpcs1 = ""

        ' Posted values are loaded into the TextBoxes before Page_Load disables them, so their
        ' Text here is what the user typed.
        For Each gvRow As GridViewRow In gvList.Rows
            If gvRow.RowType = DataControlRowType.DataRow Then

                Dim itmCode As String
                itmCode = gvRow.Cells(1).Text


                Dim txtBuffer As TextBox = TryCast(gvRow.Cells(0).FindControl("txtBuffer"), TextBox)
                Dim suggsOrdpcs As TextBox = TryCast(gvRow.Cells(0).FindControl("txtsuggsOrdpcs"), TextBox)


                buffer1 = txtBuffer.Text
                suggs_ordpcs1 = suggsOrdpcs.Text

            End If
        Next

        ' The loop above only reads values into locals; the recomputation itself happens in
        ' PopulateList.
        Call PopulateList()
    End Sub

    ''' <summary>
    ''' The grid is filled before the popup script is registered, so the reopened search dialog
    ''' shows fresh results after the postback.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Call populateVendor()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer()", True)
    End Sub

    ''' <summary>
    ''' Finds up to 20 active vendors whose name contains the search text, ordered by name and
    ''' grouped by code. The LEFT JOINs to item and manufacturer otherwise add one row per item. An
    ''' empty search becomes LIKE '%%' and matches every non-null name.
    ''' </summary>
    Sub populateVendor()
        Dim mdt As New DataTable
        Dim objWSDL As New BasePage
        Dim mSQLQuery As String = ""
        ' A vendor without a currency code is shown with the default 'PHP', and a missing group
        ' code is shown as ''.
        mSQLQuery = "select A.vendorname as vendorName, " &
                    "       A.code, " &
                    "       A.paymentTerms as PaymentTerms, " &
                    "       ifnull(A.currencyCode,'PHP') as currencyCode, " &
                    "       ifnull(A.groupCode,'') as groupCode, " &
                    "       B.firmname From vendor  A " &
                    "LEFT JOIN ITEM B ON A.CODE = B.PrefVendor LEFT JOIN Manufacturer C ON B.firmCode = C.Code " &
                    "where A.vendorname like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%'  " &
                    "  and A.isActive = 1 group BY a.code Order by A.vendorname Limit 20 "
        mdt = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvCustomerList.DataSource = mdt
        gvCustomerList.DataBind()

    End Sub

    ''' <summary>
    ''' Applies the chosen vendor. It loads that vendor's manufacturers, then checks whether an ICO
    ''' of the current type was already added this month. If one exists it loads that ICO, otherwise
    ''' it opens the week-buffer dialog. selectType must already hold the type, because it is part
    ''' of the lookup.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' Cell 0 goes into hiddenCustomerCode, which every vendor-filtered query uses. Cell 1 is
        ' only displayed in txtCustomerCode. HtmlDecode is applied to the name because GridView
        ' cell text is HTML-encoded.
        Dim vendorCode As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim hiddenCustomerCode1 As String = gvCustomerList.SelectedRow.Cells(1).Text
        Dim customerName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim remarks2 As String = gvCustomerList.SelectedRow.Cells(3).Text
        Dim terms As String = gvCustomerList.SelectedRow.Cells(5).Text
        txtCustomerCode.Text = hiddenCustomerCode1
        hiddenCustomerCode.Text = vendorCode
        Dim objWSDL As New BasePage
        Dim mdt As New DataTable
        Dim mdtSoFrmDetails As New DataTable
        Dim mSQLQuery As String = ""
        Dim custId As String
        custId = hiddenCustomerCode.Text
        ' DISTINCT together with the INNER JOIN lists each manufacturer once and only for items
        ' whose preferred vendor is this code.
        mSQLQuery = "SELECT DISTINCT mn.description,mn.code " &
                    " FROM item itm " &
                    "INNER Join manufacturer mn ON itm.firmcode = mn.code " &
                    "WHERE itm.PrefVendor = '" & MySqlHelper.EscapeString(vendorCode) & "'"
        mdt = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))

        ' The "ALL" entry is given value "" so that PopulateList treats it as no manufacturer
        ' filter.
        cboManufacturer.Items.Clear()
        cboManufacturer.Items.Add(New ListItem("ALL", ""))

        For Each dr In mdt.Rows
            cboManufacturer.Items.Add(New ListItem(dr("description"), dr("code")))
        Next

        ' Counts icoh headers for this vendor and type whose dtAdded month name matches the
        ' current month.
        mSQLQuery = "Select ID from icoh where vendorCode = '" & MySqlHelper.EscapeString(custId) & "' and Date_format(dtAdded, '%M') = Date_Format(now(), '%M') and type ='" & MySqlHelper.EscapeString(selectType.Text) & "' "
        mdt = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))
        Dim CountVendoCode As Integer = mdt.Rows.Count
        ' The WHERE on B turns the LEFT JOIN into a match-only join. This counts ICO headers of
        ' any vendor whose transNo also appears on a purchaseorderh row added in the current
        ' month.
        mSQLQuery = "Select A.TransNo from icoh A  LEFT JOIN purchaseorderh B ON A.TransNo = b.transno where Date_format(B.dtAdded, '%M') = Date_Format(now(), '%M')"
        mdtSoFrmDetails = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))
        Dim CountTransNoFrmsalesOrder As Integer = mdtSoFrmDetails.Rows.Count
        If CountVendoCode > 0 Then
            Call PopulateListExits()
            ' With an existing ICO on screen, For Approval stays off when any ICO has already
            ' become a purchase order this month.
            If CountTransNoFrmsalesOrder > 0 Then
                btnForApproval.Enabled = False
            End If


            ' The hide and show scripts use different keys ("Pop" and "Popup"), so ScriptManager
            ' emits both; registering two blocks with the same type and key keeps only the first.
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
            btnOk.Enabled = False

        Else
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "showmodalweekbuffer()", True)
        End If


    End Sub

    ''' <summary>
    ''' Confirms the week buffer from the modal and starts a new draft by setting a DRAFT-ICO
    ''' number, the buffer, normal mode and today's date.
    ''' </summary>
    Protected Sub btnweeksbuffer_Click(sender As Object, e As EventArgs) Handles btnweeksbuffer.Click
        Dim number As String
        number = txtmodalweeksBuffer.Text
        ' Only emptiness is checked. Any non-empty text is accepted and later goes into the SQL
        ' arithmetic as described in PopulateList.
        If number = "" Then
            ShowPopupMessage("Please Input Week buffer", "Warning")
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "showmodalweekbuffer()", True)
        Else
            ' GenerateNewDraftNo reads the lines table, so this number is what InsertICO will also
            ' generate, unless lines are saved in between.
            txtPoTransNo.Text = GenerateNewDraftNo()
            txtweekbuffer.Text = number
            Editmode.Text = ""
            ' The MM/dd/yyyy text is later parsed back with CDate in SaveDraftDocument, which uses
            ' the current culture's date order.
            txttransdate.Text = Format(Now(), "MM/dd/yyyy")
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "Hidemodalweekbuffer();", True)
        End If
    End Sub

    ''' <summary>
    ''' Writes a bare icoh header (draft number, buffer, vendor, branch, user, with dates from
    ''' now()) on a directly opened connection, outside any transaction. Before that it works out
    ''' the next ICO number for the branch.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click

        Dim qry As String = ""
        Dim cDraftNo As String = ""
        Dim lNewNo As Long = 0

        Dim objWSDL As New BasePage
        Dim sSQLCmd As String = ""
        Dim mDt As New DataTable
        Dim myConn As New MySqlConnection
        Dim myCmd As New MySqlCommand
        Dim myDtAdapt As New MySqlDataAdapter
        Dim mDataSet As New DataSet

        myConn = objWSDL.GetConnection(Session("dbName"))
        myConn.Open()

        Dim intCust As String
        intCust = MySqlHelper.EscapeString(hiddenCustomerCode.Text)

        Dim intBuffer As String
        intBuffer = txtweekbuffer.Text

        Dim intPOTrans As String
        intPOTrans = txtPoTransNo.Text

        Dim tDate As String
        tDate = txttransdate.Text

        With myCmd
            .Connection = myConn
        End With

        mDataSet = New DataSet
        ' Reads the last six characters of each branch transNo as an unsigned number. For example,
        ' a transNo ending "000041" gives 41. IFNULL yields 0 when the branch has no rows.
        sSQLCmd = "  Select IFNULL(max(cast(Right(transNo, 6) As unsigned)), 0) As MaxtransNo  " _
                & "from icoh WHERE brcode = '" & Session("brcode") & "'"
        myCmd.CommandText = sSQLCmd
        myCmd.CommandTimeout = 360

        myDtAdapt = New MySqlDataAdapter(myCmd)
        myDtAdapt.Fill(mDataSet)

        mDt = mDataSet.Tables(0)

        ' Only the first row is needed, because MAX returns a single row.
        For Each row In mDt.Rows
            lNewNo = row("MaxtransNo")
            Exit For
        Next

        ' Adds one and pads to six digits, so 41 becomes "ICO-" + branch code + "-000042".
        cDraftNo = "ICO-" & Session("brcode") & "-" & (lNewNo + 1).ToString.PadLeft(6, "0")


        sSQLCmd = "insert into icoh(draftNo, weekBuffer, vendorCode, transdate, dtAdded, brcode, addedByUser) VALUES (  " _
                    & "'" & MySqlHelper.EscapeString(txtPoTransNo.Text) & "'," _
                    & "'" & MySqlHelper.EscapeString(txtweekbuffer.Text) & "', " _
                    & "'" & intCust & "'," _
                    & "now(), " _
                    & "now(), " _
                    & "'" & Session("brcode") & "', " _
                    & "'" & Session("usercd") & "'  " _
                    & " ) "
        myCmd.CommandText = sSQLCmd
        myCmd.CommandType = CommandType.Text
        myCmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Turns the ICO on screen into a purchase order. It picks a PO number not yet used as a
    ''' purchaseorderh draftNo, writes the PO header, and relinks icoh to the new number. Then it
    ''' copies every icol line into purchaseorderl and relinks icol. The header and the icoh update
    ''' share one transaction. Each line insert, and the final icol update, runs in its own
    ''' transaction on a second connection.
    ''' </summary>
    Sub SaveDraftDocument()
        Dim objWSDL As New BasePage

        Dim qry As String = ""
        Dim mdt As New DataTable
        Dim mdt2 As New DataTable
        Dim mExit As Boolean = True
        Dim hiddeCode As String = hiddenCustomerCode.Text
        Dim intbuffer As String = txtweekbuffer.Text
        Dim type As String = selectType.Text
        ' Captured before txtPoTransNo is overwritten with the PO number, because the icoh update,
        ' the line read and the icol update all look for the old ICO number.
        Dim copFromTransno As String = MySqlHelper.EscapeString(txtPoTransNo.Text)
        txtPoTransNo.Text = GenerateNewTransNo()

        ' mExit turns False before the Try, so the loop ends after one save attempt whether it
        ' succeeds or fails. It repeats only while the candidate number is found as a draftNo.
        While mExit = True

            qry = "Select * From purchaseorderh where draftNo = '" & Trim(txtPoTransNo.Text) & "'"
            mdt = objWSDL.GetSQLQuery(qry, Session("dbName"))

            If mdt.Rows.Count > 0 Then

                mExit = True
                txtPoTransNo.Text = GenerateNewTransNo()
            Else
                mExit = False
                Dim myConn As New MySqlConnection
                Dim myCmd As New MySqlCommand
                Dim myDtAdapt As New MySqlDataAdapter
                Dim mDataSet As New DataSet
                Dim torsdasConn As New MySqlConnection
                Dim torsdasCmd As New MySqlCommand

                ' Two connections are opened: myConn for the header and icoh update, and
                ' torsdasConn for the lines. The line transaction is already open while the header
                ' is written.
                torsdasConn = objWSDL.GetConnection(Session("dbName"))
                torsdasConn.Open()
                Dim torsdaTrans As MySqlTransaction = torsdasConn.BeginTransaction(IsolationLevel.ReadCommitted)

                With torsdasCmd
                    .Connection = torsdasConn
                    .Transaction = torsdaTrans
                End With

                myConn = objWSDL.GetConnection(Session("dbName"))
                myConn.Open()
                Dim mTrans As MySqlTransaction = myConn.BeginTransaction(IsolationLevel.ReadCommitted)

                With myCmd
                    .Connection = myConn
                    .Transaction = mTrans
                End With

                Try


                    Dim dtDocDate As String = totalBeforeDiscount.Text


                    ' The totals, discount, freight and tax boxes go through CDbl, and the date
                    ' goes through CDate. Empty or non-numeric text throws there, which lands in
                    ' the Catch before anything runs on myConn. The three document dates all come
                    ' from txttransdate, and status is fixed to 'Open'.
                    qry = "Insert Into purchaseOrderh ( transno, " _
                            & " brcode, " _
                            & " status, " _
                            & " transDate, " _
                            & " deliveryDate, " _
                            & " documentDate, " _
                            & " vendorcode, " _
                            & " doctype, " _
                            & " vendorRefNo, " _
                            & " remarks, " _
                            & " totalBeforeDiscount, " _
                            & " totalPaymentDue, " _
                            & " buyer, " _
                            & " PurchaseRequisition, " _
                            & " PurchaseOrderReference, " _
                            & " paymentTerms, " _
                            & " currencyCode, " _
                            & " dtAdded, " _
                            & " addedByuser, " _
                            & " discount, " _
                            & " freight, " _
                            & " tax " _
                           & " ) Values ( " _
                           & " '" & txtPoTransNo.Text & "', " _
                           & " '" & Session("brcode") & "', " _
                           & " '" & "Open" & "', " _
                           & " '" & Format(CDate(txttransdate.Text), "yyyy-MM-dd") & "', " _
                           & " '" & Format(CDate(txttransdate.Text), "yyyy-MM-dd") & "', " _
                           & " '" & Format(CDate(txttransdate.Text), "yyyy-MM-dd") & "', " _
                           & " '" & MySqlHelper.EscapeString(hiddenCustomerCode.Text) & "', " _
                           & " '" & MySqlHelper.EscapeString(doctype.Text) & "', " _
                           & " '" & "" & "', " _
                           & " '" & MySqlHelper.EscapeString(remarks.Text) & "', " _
                           & " '" & CDbl(totalBeforeDiscount.Text) & "', " _
                           & " '" & CDbl(totalPaymentDue.Text) & "', " _
                           & " '', " _
                           & " '0', " _
                           & " '0', " _
                           & " '" & MySqlHelper.EscapeString(paymentTerms.Text) & "', " _
                           & " '" & MySqlHelper.EscapeString(currencyCode.Text) & "', " _
                           & " now(), " _
                           & " '" & Session("usercd") & "', " _
                           & " '" & CDbl(discount.Text) & "', " _
                           & " '" & CDbl(freight.Text) & "', " _
                           & " '" & CDbl(tax.Text) & "' " _
                           & " ) "
                    myCmd.CommandText = qry
                    myCmd.CommandType = CommandType.Text
                    myCmd.ExecuteNonQuery()

                    ' Runs in the same transaction as the header insert. For example, icoh rows
                    ' numbered "DRAFT-ICO-000007" commit as the new PO number together with the PO
                    ' header.
                    qry = "Update Icoh set transNo = '" & txtPoTransNo.Text & "' where TransNo = '" & copFromTransno & "'"

                    myCmd.CommandText = qry
                    myCmd.CommandType = CommandType.Text
                    myCmd.ExecuteNonQuery()

                    ' The header and the icoh relink are committed here, before any line is
                    ' written.
                    mTrans.Commit()

                    myDtAdapt.Dispose()
                    myCmd.Dispose()
                    myConn.Close()

                    ' Lines are read by a contains match on the old number rather than equality,
                    ' and before the final icol update, so they still carry the old number.
                    qry = "Select itemCode as itmCode, itemsPerUnit as pack, suggestedOrderUoM as suggsOrdcse, suggestedOrderPcs as suggsOrdpcs, serno, itemnm, unitPrice, wrhse, UomCode, basedfrom, basedTransNo, currencyCode, exchangeRate, discount, inventoryUoM, taxCode, taxAmount, lineTotalLocal, lineCurrency, lineTotalForeign, OcrCode, OcrCode2, OcrCode3, OcrCode4, OcrCode5, lineNum, bomID from icol where transNo Like '%" & Trim(copFromTransno) & "%'"
                    mdt2 = objWSDL.GetSQLQuery(qry, Session("dbName"))

                    ' The first line uses the connection opened before the Try. The loop closes it
                    ' after each line, so every later line reopens it and begins a new
                    ' transaction. With three lines, for example, the second and third reopen.
                    For Each row In mdt2.Rows
                        If torsdasConn.State = ConnectionState.Closed Then
                            'Open Connection
                            torsdasConn = objWSDL.GetConnection(Session("dbName"))
                            torsdasConn.Open()

                            'Begin Transaction
                            torsdaTrans = torsdasConn.BeginTransaction(IsolationLevel.ReadCommitted)

                            With torsdasCmd
                                .Connection = torsdasConn
                                .Transaction = torsdaTrans
                            End With
                        Else

                        End If

                        ' Each field is converted to String. A DBNull in any of them makes that
                        ' conversion throw, which sends control to the Catch.
                        Dim itmCode As String = MySqlHelper.EscapeString(row("itmcode"))
                        Dim perunit As String = row("pack")
                        Dim suggsOrdcse As String = row("suggsordcse")
                        Dim suggsOrdpcs As String = MySqlHelper.EscapeString(row("suggsordpcs"))
                        Dim serno As String = MySqlHelper.EscapeString(row("serno"))
                        Dim itemnm As String = MySqlHelper.EscapeString(row("itemnm"))
                        Dim unitprice As String = MySqlHelper.EscapeString(row("unitprice"))
                        Dim wrhse As String = MySqlHelper.EscapeString(row("wrhse"))
                        Dim suggsOrdpcs2 As String = row("suggsordpcs")
                        Dim uomcode As String = MySqlHelper.EscapeString(row("uomcode"))
                        Dim basedfrom As String = row("basedfrom")
                        Dim basedtransNo As String = row("basedtransno")
                        Dim currencycode As String = MySqlHelper.EscapeString(row("currencycode"))
                        Dim exchangerate As String = row("exchangerate")
                        Dim discount As String = MySqlHelper.EscapeString(row("discount"))
                        Dim inventoryuom As String = MySqlHelper.EscapeString(row("inventoryuom"))
                        Dim taxcode As String = MySqlHelper.EscapeString(row("taxcode"))
                        Dim taxamount As String = MySqlHelper.EscapeString(row("taxamount"))
                        Dim linetotallocal As String = MySqlHelper.EscapeString(row("linetotallocal"))
                        Dim linecurrency As String = MySqlHelper.EscapeString(row("linecurrency"))
                        Dim linetotalforeign As String = MySqlHelper.EscapeString(row("linetotalforeign"))
                        Dim ocrcode As String = MySqlHelper.EscapeString(row("ocrcode"))
                        Dim ocrcode2 As String = MySqlHelper.EscapeString(row("ocrcode2"))
                        Dim ocrcode3 As String = MySqlHelper.EscapeString(row("ocrcode3"))
                        Dim ocrcode4 As String = MySqlHelper.EscapeString(row("ocrcode4"))
                        Dim ocrcode5 As String = MySqlHelper.EscapeString(row("ocrcode5"))
                        Dim linenum As String = MySqlHelper.EscapeString(row("linenum"))
                        Dim bomid As String = row("bomid")

                        ' qty and openqty both take the icol suggestedOrderPcs value, which
                        ' InsertICO stored from the row's suggested-pieces box. itemsperunit is
                        ' written as 0 and lnstatus as ''.
                        qry = "insert into purchaseorderl ( transno, " _
                                & " brcode, " _
                                & " usercd, " _
                                & " serno, " _
                                & " itemcd, " _
                                & " itemnm, " _
                                & " unitprice, " _
                                & " currencycode, " _
                                & " qty, " _
                                & " openqty, " _
                                & " lnstatus, " _
                                & " wrhse, " _
                                & " uomcode, " _
                                & " discount, " _
                                & " inventoryuom, " _
                                & " itemsperunit, " _
                                & " taxcode, " _
                                & " taxamount, " _
                                & " linetotallocal, " _
                                & " linecurrency, " _
                                & " linetotalforeign, " _
                                & " dtadded, " _
                                & " ocrcode, " _
                                & " ocrcode2, " _
                                & " ocrcode3, " _
                                & " ocrcode4, " _
                                & " ocrcode5, " _
                                & " linenum " _
                               & " ) values (  " _
                               & " '" & txtPoTransNo.Text & "', " _
                               & " '" & Session("brcode") & "', " _
                               & " '" & Session("usercd") & "', " _
                               & " '" & serno & "', " _
                               & " '" & itmCode & "', " _
                               & " '" & itemnm & "', " _
                               & " '" & unitprice & "', " _
                               & " '" & currencycode & "', " _
                               & " '" & suggsOrdpcs & "', " _
                               & " '" & suggsOrdpcs & "', " _
                               & " '', " _
                               & " '" & wrhse & "', " _
                               & " '" & uomcode & "', " _
                               & " '" & discount & "', " _
                               & " '" & inventoryuom & "', " _
                               & " 0, " _
                               & " '" & taxcode & "', " _
                               & " '" & taxamount & "', " _
                               & " '" & linetotallocal & "', " _
                               & " '" & linecurrency & "', " _
                               & " '" & linetotalforeign & "', " _
                               & " now(), " _
                               & " '" & ocrcode & "', " _
                               & " '" & ocrcode2 & "', " _
                               & " '" & ocrcode3 & "', " _
                               & " '" & ocrcode4 & "', " _
                               & " '" & ocrcode5 & "', " _
                               & " '" & linenum & "'" _
                               & " ) "
                        torsdasCmd.CommandText = qry
                        torsdasCmd.CommandType = CommandType.Text
                        torsdasCmd.ExecuteNonQuery()

                        ' Each line is committed on its own before its connection closes, so lines
                        ' written before a later failure stay in purchaseorderl.
                        torsdaTrans.Commit()

                        myDtAdapt.Dispose()
                        torsdasCmd.Dispose()
                        torsdasConn.Close()

                    Next

                    'Last part
                    'Open Connection
                    torsdasConn = objWSDL.GetConnection(Session("dbName"))
                    ' A fresh connection and transaction is opened for the last step, because the
                    ' loop closed the previous one.
                    torsdasConn.Open()

                    'Begin Transaction
                    torsdaTrans = torsdasConn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With torsdasCmd
                        .Connection = torsdasConn
                        .Transaction = torsdaTrans
                    End With

                    ' Relinks the icol lines with an exact match on the old number. The read above
                    ' used a contains match.
                    qry = "Update icol set transNo = '" & txtPoTransNo.Text & "' where TransNo = '" & copFromTransno & "' "


                    torsdasCmd.CommandText = qry
                    torsdasCmd.CommandType = CommandType.Text
                    torsdasCmd.ExecuteNonQuery()

                    torsdaTrans.Commit()
                    myCmd.Dispose()
                    myConn.Close()

                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Catch ex As Exception
                    ' An error has occured so lets rollback this baby!
                    mTrans.Rollback()
                    myDtAdapt.Dispose()
                    myCmd.Dispose()
                    myConn.Close()

                    torsdasCmd.Dispose()
                    torsdasConn.Close()

                    ' Single quotes are stripped because ShowPopupMessage places the text inside a
                    ' single-quoted JavaScript string.
                    ShowPopupMessage("Error:" + Replace(ex.Message, "'", ""), "Not Saved!")
                End Try

            End If

        End While

    End Sub

    ''' <summary>
    ''' After the copy to purchase order, For Approval and row removal are switched off, whether
    ''' SaveDraftDocument saved or reported an error.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click

        Call SaveDraftDocument()
        btnForApproval.Enabled = False
        btnRemoveRow.Enabled = False
    End Sub

    ''' <summary>
    ''' After InsertICO the filters and the vendor search are locked, so the saved worksheet cannot
    ''' be refiltered on this page.
    ''' </summary>
    Protected Sub btnsave_Click(sender As Object, e As EventArgs) Handles btnsave.Click
        InsertICO()
        btnRemoveRow.Enabled = False
        selectType.Enabled = False
        lnkSearchCustomer.Visible = False
        cboWarehouse.Enabled = False
        cboManufacturer.Enabled = False
        btnRemoveRow.Enabled = False
        btnOk.Enabled = False
    End Sub

    ''' <summary>
    ''' Saves the current grid as a new ICO. It writes an icoh header with a fresh DRAFT-ICO number
    ''' used as both draftNo and transNo, commits it, then inserts one icol row per grid row, each
    ''' in its own transaction. On success it switches the page to the For Approval stage.
    ''' </summary>
    Function InsertICO() As String
        Dim objWSDL As New BasePage
        Dim mdt As New DataTable
        Dim qry As String = ""
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        Dim type As String = selectType.Text

        Dim mExit As Boolean = True

        ' The number shown on screen is replaced here, so the draft number set by
        ' btnweeksbuffer_Click is regenerated at save time.
        txtPoTransNo.Text = GenerateNewDraftNo()
        mExit = False

        Dim myConn As New MySqlConnection
        Dim myCmd As New MySqlCommand
        Dim torsdasConn As New MySqlConnection
        Dim torsdasCmd As New MySqlCommand
        Dim torsdaTrans As MySqlTransaction
        Dim mDtAdapt As New MySqlDataAdapter
        Dim mDataSet As New DataSet
        Dim torsdasDataSet As New DataSet


        myConn = objWSDL.GetConnection(Session("dbName"))
        myConn.Open()
        Dim mTrans As MySqlTransaction = myConn.BeginTransaction(IsolationLevel.ReadCommitted)

        With myCmd
            .Connection = myConn
            .Transaction = mTrans
        End With

        Try

            ' The selected type text is stored in both selectedType and type. Header amounts are
            ' stored as the text shown in the header boxes.
            qry = "insert into icoh(draftNo, transNo, selectedType, weekBuffer, vendorCode, transdate, dtAdded, brcode, docType, remarks, totalBeforeDiscount, totalPaymentDue, paymentTerms, currencyCode, discount, freight, tax, type, addedByUser) VALUES (  " _
                        & "'" & txtPoTransNo.Text & "', " _
                        & "'" & txtPoTransNo.Text & "', " _
                        & "'" & MySqlHelper.EscapeString(selectType.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(txtweekbuffer.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(hiddenCustomerCode.Text) & "', " _
                        & "now(), " _
                        & "now(), " _
                        & "'" & Session("brcode") & "', " _
                        & "'" & MySqlHelper.EscapeString(doctype.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(remarks.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(totalBeforeDiscount.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(totalPaymentDue.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(paymentTerms.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(currencyCode.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(discount.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(freight.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(tax.Text) & "', " _
                        & "'" & MySqlHelper.EscapeString(type) & "', " _
                        & "'" & Session("usercd") & "'  " _
                       & " ) "

            myCmd.CommandText = qry
            myCmd.CommandType = CommandType.Text
            myCmd.ExecuteNonQuery()

            ' The header is committed before any line is inserted.
            mTrans.Commit()
            myCmd.Dispose()
            myConn.Close()

            For Each gvRow As GridViewRow In gvList.Rows


                ' On the first row torsdasConn is still the unopened new connection and so counts
                ' as Closed. Each row then closes it, so every row opens its own connection and
                ' transaction.
                If torsdasConn.State = ConnectionState.Closed Then
                    'Open Connection
                    torsdasConn = objWSDL.GetConnection(Session("dbName"))
                    torsdasConn.Open()

                    'Begin Transaction
                    torsdaTrans = torsdasConn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With torsdasCmd
                        .Connection = torsdasConn
                        .Transaction = torsdaTrans
                    End With
                Else

                End If


                Dim itmCode As String
                itmCode = gvRow.Cells(1).Text

                Dim lblTransNo As Label
                Dim transNo As String

                ' The hidden line fields (serial, price, tax, cost centre codes and so on) are
                ' read from labels in the row's first-cell template, which PopulateList's columns
                ' filled when the grid was bound.
                lblTransNo = TryCast(gvRow.Cells(0).FindControl("lblTransNo"), Label)
                transNo = lblTransNo.Text
                Dim txtBuffer As TextBox = TryCast(gvRow.Cells(0).FindControl("txtBuffer"), TextBox)
                Dim txtSuggsOrdpcs As TextBox = TryCast(gvRow.Cells(0).FindControl("txtsuggsOrdpcs"), TextBox)
                Dim lblserno As Label = TryCast(gvRow.Cells(0).FindControl("lblserno"), Label)
                Dim lblitemnm As Label = TryCast(gvRow.Cells(0).FindControl("lblitemnm"), Label)
                Dim lblunitPrice As Label = TryCast(gvRow.Cells(0).FindControl("lblunitPrice"), Label)
                Dim lblwrhse As Label = TryCast(gvRow.Cells(0).FindControl("lblwrhse"), Label)
                Dim lblUoMCode As Label = TryCast(gvRow.Cells(0).FindControl("lblUoMCode"), Label)
                Dim lblbasedfrom As Label = TryCast(gvRow.Cells(0).FindControl("lblbasedfrom"), Label)
                Dim lblbasedTransNo As Label = TryCast(gvRow.Cells(0).FindControl("lblbasedTransNo"), Label)
                Dim lblcurrencyCode As Label = TryCast(gvRow.Cells(0).FindControl("lblcurrencyCode"), Label)
                Dim lblexchangeRate As Label = TryCast(gvRow.Cells(0).FindControl("lblexchangeRate"), Label)
                Dim lbldiscount As Label = TryCast(gvRow.Cells(0).FindControl("lbldiscount"), Label)
                Dim lblinventoryUoM As Label = TryCast(gvRow.Cells(0).FindControl("lblinventoryUoM"), Label)
                Dim lbltaxCode As Label = TryCast(gvRow.Cells(0).FindControl("lbltaxCode"), Label)
                Dim lbltaxAmount As Label = TryCast(gvRow.Cells(0).FindControl("lbltaxAmount"), Label)
                Dim lbllineTotalLocal As Label = TryCast(gvRow.Cells(0).FindControl("lbllineTotalLocal"), Label)
                Dim lbllineCurrency As Label = TryCast(gvRow.Cells(0).FindControl("lbllineCurrency"), Label)
                Dim lbllineTotalForeign As Label = TryCast(gvRow.Cells(0).FindControl("lbllineTotalForeign"), Label)
                Dim lblOcrCode As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode5"), Label)
                Dim lblbomID As Label = TryCast(gvRow.Cells(0).FindControl("lblbomID"), Label)
                Dim lbllineNum As Label = TryCast(gvRow.Cells(0).FindControl("lbllineNum"), Label)
                Dim lblpack As Label = TryCast(gvRow.Cells(0).FindControl("lblitemsPerUnit"), Label)
                Dim buffers As String
                Dim suggsordpcs As String
                buffers = txtBuffer.Text
                suggsordpcs = txtSuggsOrdpcs.Text
                Dim bufferValue As String
                Dim suggestedValue As String
                bufferValue = buffers
                suggestedValue = suggsordpcs
                Dim itmCode1 As String
                Dim transNo1 As String
                itmCode1 = itmCode
                transNo1 = transNo
                Dim serno As String = gvRow.Cells(2).Text
                Dim perunit As String = gvRow.Cells(4).Text
                Dim onHand As String = gvRow.Cells(5).Text
                Dim onOrder As String = gvRow.Cells(6).Text
                Dim isComitted As String = gvRow.Cells(7).Text
                Dim invntItem As String = gvRow.Cells(8).Text
                Dim averageWeekly_Sales As String = gvRow.Cells(10).Text
                Dim suggsOrdpcsCell As String = gvRow.Cells(11).Text
                Dim suggestedOrdcse As String = gvRow.Cells(12).Text
                Dim serno1 As String = lblserno.Text
                Dim itemnm As String = lblitemnm.Text
                Dim unitPrice As String = lblunitPrice.Text
                Dim wrhse As String = lblwrhse.Text
                Dim UoMcode As String = lblUoMCode.Text
                Dim basedFrom As String = lblbasedfrom.Text
                Dim BasedTransNo As String = lblbasedTransNo.Text
                Dim currencyCode1 As String = lblcurrencyCode.Text
                Dim exchangerate As String = lblexchangeRate.Text
                Dim discount1 As String = lbldiscount.Text
                Dim InventoryUoM As String = lblinventoryUoM.Text
                Dim taxCode As String = lbltaxCode.Text
                Dim taxAmount As String = lbltaxAmount.Text
                Dim linetotalLocal As String = lbllineTotalLocal.Text
                Dim lineCurrency As String = lbllineCurrency.Text
                Dim linetotalForeign As String = lbllineTotalForeign.Text
                Dim ocrCode As String = lblOcrCode.Text
                Dim ocrCode2 As String = lblOcrCode2.Text
                Dim ocrCode3 As String = lblOcrCode3.Text
                Dim ocrCode4 As String = lblOcrCode4.Text
                Dim ocrCode5 As String = lblOcrCode5.Text
                Dim lineNum As String = lbllineNum.Text
                Dim bomid As String = lblbomID.Text
                Dim buffers1 As String = bufferValue
                Dim suggsordpcs1 As String = suggestedValue

                ' CDbl("") throws, so empty numeric cells become "0" before they are converted for
                ' the insert. For example, an empty committed cell is stored as '0'.
                If isComitted = "" Then
                    isComitted = CDbl(0)
                End If
                If invntItem = "" Then
                    invntItem = CDbl(0)
                End If
                If suggsOrdpcsCell = "" Then
                    suggsOrdpcsCell = CDbl(0)
                End If
                If suggestedOrdcse = "" Then
                    suggestedOrdcse = CDbl(0)
                End If
                If unitPrice = "" Then
                    unitPrice = CDbl(0)
                End If
                If discount1 = "" Then
                    discount1 = CDbl(0)
                End If
                If taxAmount = "" Then
                    taxAmount = CDbl(0)
                End If
                If linetotalLocal = "" Then
                    linetotalLocal = CDbl(0)
                End If
                If linetotalForeign = "" Then
                    linetotalForeign = CDbl(0)
                End If

                ' bufferLine takes the row's buffer box and suggestedOrderPcs takes the row's
                ' suggested-pieces box. SaveDraftDocument later copies that suggestedOrderPcs
                ' value into purchaseorderl as qty.
                qry = "insert Into icol( " &
                    "draftNo, " &
                    "transNo, " &
                    "itemCode,itemsPerUnit, " &
                    "bufferLine, " &
                    "onHand, " &
                    "onOrder, " &
                    "isCommitted, " &
                    "totalInventory, " &
                    "aveWeeklySales3mnths, " &
                    "suggestedOrderPcs, " &
                    "suggestedOrderUoM, " &
                    "weeksSupply, " &
                    "overStock, " &
                    "brcode, " &
                    "serno, " &
                    "itemnm, " &
                    "unitPrice, " &
                    "bomID, " &
                    "wrhse, " &
                    "UoMCode, " &
                    "basedfrom, " &
                    "basedTransNo, " &
                    "currencyCode, " &
                    "exchangeRate, " &
                    "discount, " &
                    "inventoryUoM, " &
                    "taxCode, " &
                    "taxAmount, " &
                    "lineTotalLocal, " &
                    "lineCurrency, " &
                    "lineTotalForeign, " &
                    "OcrCode, " &
                    "OcrCode2, " &
                    "OcrCode3, " &
                    "OcrCode4, " &
                    "OcrCode5, " &
                    "lineNum," &
                    "addedByUser, " &
                    "dtAdded " &
                    ")" &
                    "Values('" & txtPoTransNo.Text & "' , " &
                    "'" & txtPoTransNo.Text & "' , " &
                    "'" & MySqlHelper.EscapeString(itmCode1) & "', " &
                    "'" & MySqlHelper.EscapeString(serno) & "', " &
                     "'" & MySqlHelper.EscapeString(bufferValue) & "', " &
                     "'" & MySqlHelper.EscapeString(perunit) & "', " &
                    "'" & MySqlHelper.EscapeString(onHand) & "', " &
                    "'" & MySqlHelper.EscapeString(onOrder) & "', " &
                    "'" & CDbl(isComitted) & "', " &
                    "'" & CDbl(invntItem) & "', " &
                    "'" & MySqlHelper.EscapeString(suggestedValue) & "', " &
                    "'" & MySqlHelper.EscapeString(averageWeekly_Sales) & "', " &
                     "'" & CDbl(suggsOrdpcsCell) & "', " &
                    "'" & CDbl(suggestedOrdcse) & "', " &
                     "'" & Session("brcode") & "', " &
                    "'" & MySqlHelper.EscapeString(serno1) & "', " &
                     "'" & MySqlHelper.EscapeString(itemnm) & "', " &
                     "'" & CDbl(unitPrice) & "', " &
                     "'" & MySqlHelper.EscapeString(bomid) & "', " &
                     "'" & MySqlHelper.EscapeString(wrhse) & "', " &
                    "'" & MySqlHelper.EscapeString(UoMcode) & "', " &
                    "'" & MySqlHelper.EscapeString(basedFrom) & "', " &
                     "'" & MySqlHelper.EscapeString(BasedTransNo) & "', " &
                     "'" & MySqlHelper.EscapeString(currencyCode1) & "', " &
                     "'" & MySqlHelper.EscapeString(exchangerate) & "', " &
                     "'" & CDbl(discount1) & "', " &
                     "'" & MySqlHelper.EscapeString(InventoryUoM) & "', " &
                     "'" & MySqlHelper.EscapeString(taxCode) & "', " &
                     "'" & CDbl(taxAmount) & "', " &
                     "'" & CDbl(linetotalLocal) & "', " &
                     "'" & MySqlHelper.EscapeString(lineCurrency) & "', " &
                     "'" & CDbl(linetotalForeign) & "', " &
                     "'" & MySqlHelper.EscapeString(ocrCode) & "', " &
                     "'" & MySqlHelper.EscapeString(ocrCode2) & "', " &
                     "'" & MySqlHelper.EscapeString(ocrCode3) & "', " &
                     "'" & MySqlHelper.EscapeString(ocrCode4) & "', " &
                     "'" & MySqlHelper.EscapeString(ocrCode5) & "', " &
                     "'" & MySqlHelper.EscapeString(lineNum) & "', " &
                     "'" & Session("usercd") & "', " &
                     "now() " &
                    ")"

                torsdasCmd.CommandText = qry
                torsdasCmd.CommandType = CommandType.Text
                torsdasCmd.ExecuteNonQuery()

                ' Each line is committed as soon as it is inserted, so rows saved before a failure
                ' remain in icol.
                torsdaTrans.Commit()
                mDtAdapt.Dispose()
                torsdasCmd.Dispose()
                torsdasConn.Close()


            Next
            mDtAdapt.Dispose()
            torsdasCmd.Dispose()
            torsdasConn.Close()

            ' Session("transNo") gets the saved draft number. txtPoTransNo keeps it too, and
            ' SaveDraftDocument uses it as the number to copy from.
            Session("transNo") = txtPoTransNo.Text

            btnPost.Visible = False
            btnCancel.Visible = False
            btnsave.Enabled = False
            ' The page moves to the approval stage. Save, Post, Cancel, Close and Copy From are
            ' switched off, and For Approval is switched on.
            btnForApproval.Enabled = True
            btnCopyFrom.Enabled = False

            btnClose.Visible = False
            ' The Add New button is shown only if ActionPanel contains a control with that ID.
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If

            ShowPopupMessage("Record Successfully Saved!", "Saved!")
            ' btnEditList is set explicitly because EnableDisableGvList leaves the buttons alone
            ' when the grid has no rows.
            Call EnableDisableGvList(False)
            btnEditList.Enabled = False
        Catch ex As Exception
            ' An error has occured so lets rollback this baby!
            mTrans.Rollback()
            torsdaTrans.Rollback()

            mDtAdapt.Dispose()
            myCmd.Dispose()
            myConn.Close()

            ' Quotes are removed from the error text for the same reason as in SaveDraftDocument.
            ShowPopupMessage("Error:" + Replace(ex.Message, "'", ""), "Not Saved!")
        End Try

    End Function

    ''' <summary>
    ''' Works out the next draft number from the largest six-digit suffix of draftNo across all icol
    ''' rows, for every branch together. For example, a maximum of 41 gives "DRAFT-ICO-000042", and
    ''' an empty table gives "DRAFT-ICO-000001". The counter is read from lines, so a header saved
    ''' without lines does not advance it.
    ''' </summary>
    Function GenerateNewDraftNo() As String
        Dim qrynew As String = ""
        Dim dt As New DataTable
        Dim lNewTransNo As Long = 0
        Dim objWSDL As New BasePage
        qrynew = " Select IFNULL(max(cast(Right(draftNo, 6) As unsigned)), 0) As MaxtransNo  " _
                       & "from icol"
        dt = objWSDL.GetSQLQuery(qrynew, Session("dbName"))
        For Each row In dt.Rows
            lNewTransNo = row("MaxtransNo")
            Exit For
        Next

        ' PadLeft only fills up to six digits. At 1000000 the suffix has seven digits, and its
        ' last six read back as 0.
        GenerateNewDraftNo = "DRAFT-ICO-" & (lNewTransNo + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Calls the client AlertMessage function with the heading and text. All calls share the key
    ''' "Alert", so within one request only the first message registered is emitted. Single quotes
    ''' in either argument would end the JavaScript string early.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    ''' <summary>
    ''' Works out the next PO number for the current branch from the largest six-digit suffix of
    ''' purchaseorderh.transNo. For example, 122 gives "PO-" + branch code + "-000123", and a branch
    ''' with no orders gets 000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim qrynew As String = ""
        Dim dt As New DataTable
        Dim lNewTransNo As Long = 0
        Dim objWSDL As New BasePage
        qrynew = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM purchaseorderh where brcode='" & Session("brcode") & "'"
        dt = objWSDL.GetSQLQuery(qrynew, Session("dbName"))

        For Each row In dt.Rows
            lNewTransNo = row("MaxTrans")
            Exit For
        Next

        GenerateNewTransNo = "PO-" & Session("brcode") & "-" & (lNewTransNo + 1).ToString.PadLeft(6, "0")


    End Function

    ''' <summary>
    ''' Fills the warehouse drop-down with active warehouses whose name does not contain "variance",
    ''' main warehouses first. The list can be narrowed to the user's permitted warehouses.
    ''' </summary>
    Sub PopulateWarehouse()
        Dim mdt As New DataTable
        Dim objWSDL As New BasePage
        Dim mSQLQuery As String = ""
        Dim mdtWarehouse As New DataTable
        Dim strFilterWhse As String = ""

        ' The list is narrowed only when both the system flag and the user flag in Session are
        ' "Y". The user name is placed in the SQL with each single quote doubled.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            strFilterWhse = "   and warehousecode in (SELECT l.whsecode " &
                            "                       FROM warehousecontroll l " &
                            "                        Left Join warehousecontrolh h on l.code=h.code " &
                            "                        Where h.isActive = 1 " &
                            "                         and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If

        mSQLQuery = "select warehouseCode,warehouseName from Warehouse where isactive=1 " &
                    "   and (not warehousename like '%variance%' ) " & strFilterWhse &
                    "Order by isMain desc, warehouseCode "

        mdt = objWSDL.GetSQLQuery(mSQLQuery, Session("dbName"))

        cboWarehouse.Items.Clear()
        ' The "All" entry has value "", which PopulateList treats as no warehouse filter and
        ' Page_Load treats as a reason to rebuild the list.
        cboWarehouse.Items.Add(New ListItem("All", ""))

        For Each dr In mdt.Rows
            cboWarehouse.Items.Add(New ListItem(dr("warehouseCode") & "-" & dr("warehouseName"), dr("warehouseCode")))

        Next

    End Sub

    ''' <summary>
    ''' Resets the page to the start of the flow. It re-enables the type, vendor and filter
    ''' controls, clears the header boxes and both grids, empties the manufacturer list, and shows a
    ''' fresh draft number.
    ''' </summary>
    Protected Sub btnClear_Click(sender As Object, e As EventArgs)
        selectType.Enabled = True
        lnkSearchCustomer.Visible = True
        cboWarehouse.Enabled = True
        selectType.Text = ""
        cboWarehouse.SelectedIndex = 0
        txtCustomerCode.Text = ""
        hiddenCustomerCode.Text = ""
        doctype.Text = ""
        remarks.Text = ""
        totalBeforeDiscount.Text = ""
        totalPaymentDue.Text = ""
        paymentTerms.Text = ""
        currencyCode.Text = ""
        discount.Text = ""
        freight.Text = ""
        tax.Text = ""
        gvList.DataSource = Nothing
        gvList.DataBind()
        txtweekbuffer.Text = ""
        txtmodalweeksBuffer.Text = ""
        txtSearchCustomer.Text = ""
        gvCustomerList.DataSource = Nothing
        gvCustomerList.DataBind()

        cboManufacturer.Enabled = True
        cboManufacturer.Items.Clear()
        cboManufacturer.Items.Add(New ListItem("ALL", ""))
        btnOk.Enabled = True
        btnsave.Enabled = False
        txtPoTransNo.Text = GenerateNewDraftNo()
        btnForApproval.Enabled = False
    End Sub

    ''' <summary>
    ''' Builds the worksheet from the current type, vendor, buffer and filters in whichever mode
    ''' Editmode holds.
    ''' </summary>
    Protected Sub btnOk_Click(sender As Object, e As EventArgs)
        Call PopulateList()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from its own posted rows, leaving out rows whose chkRow box is checked.
    ''' The database is not touched. In normal mode the next PopulateList runs the full query again
    ''' and brings removed items back. In edit mode the rerun walks only the remaining rows.
    ''' </summary>
    Protected Sub btnRemoveRow_Click(sender As Object, e As EventArgs)

        ' Column names match the fields the grid templates bind to, so the rebuilt table can be
        ' bound to the same gvList.
        Dim dt As New DataTable
        dt.Columns.Add("itmCode", GetType(String))
        dt.Columns.Add("pack", GetType(String))
        dt.Columns.Add("transNo", GetType(String))
        dt.Columns.Add("Buffer", GetType(String))
        dt.Columns.Add("serno", GetType(String))
        dt.Columns.Add("itemnm", GetType(String))
        dt.Columns.Add("unitPrice", GetType(String))
        dt.Columns.Add("wrhse", GetType(String))
        dt.Columns.Add("UoMCode", GetType(String))
        dt.Columns.Add("basedfrom", GetType(String))
        dt.Columns.Add("basedTransNo", GetType(String))
        dt.Columns.Add("currencyCode", GetType(String))
        dt.Columns.Add("exchangeRate", GetType(String))
        dt.Columns.Add("discount", GetType(String))
        dt.Columns.Add("inventoryUoM", GetType(String))
        dt.Columns.Add("taxCode", GetType(String))
        dt.Columns.Add("taxAmount", GetType(String))
        dt.Columns.Add("lineTotalLocal", GetType(String))
        dt.Columns.Add("lineCurrency", GetType(String))
        dt.Columns.Add("lineTotalForeign", GetType(String))
        dt.Columns.Add("OcrCode", GetType(String))
        dt.Columns.Add("OcrCode2", GetType(String))
        dt.Columns.Add("OcrCode3", GetType(String))
        dt.Columns.Add("OcrCode4", GetType(String))
        dt.Columns.Add("OcrCode5", GetType(String))
        dt.Columns.Add("bomID", GetType(String))
        dt.Columns.Add("lineNum", GetType(String))
        dt.Columns.Add("itemsPerUnit", GetType(String))
        dt.Columns.Add("onhand", GetType(String))
        dt.Columns.Add("onOrder", GetType(String))
        dt.Columns.Add("isComitted", GetType(String))
        dt.Columns.Add("invntItem", GetType(String))
        dt.Columns.Add("AveSales", GetType(String))
        dt.Columns.Add("suggsOrdpcs", GetType(String))
        dt.Columns.Add("suggsOrdcse", GetType(String))
        dt.Columns.Add("weeksSply", GetType(String))
        dt.Columns.Add("OvrStock", GetType(String))

        For Each gvRow In gvList.Rows
            Dim chk As CheckBox = TryCast(gvRow.Cells(0).FindControl("chkRow"), CheckBox)
            Dim itmcode As String = gvRow.Cells(1).Text
            Dim transno As String = gvRow.Cells(2).Text

            Dim txtBuffer As TextBox = TryCast(gvRow.Cells(0).FindControl("txtBuffer"), TextBox)
            Dim suggsOrdpcs As TextBox = TryCast(gvRow.Cells(0).FindControl("txtsuggsOrdpcs"), TextBox)
            Dim lblserno As Label = TryCast(gvRow.Cells(0).FindControl("lblserno"), Label)
            Dim lblTransNo1 As Label = TryCast(gvRow.Cells(0).FindControl("lblTransNo"), Label)
            Dim lblitemnm As Label = TryCast(gvRow.Cells(0).FindControl("lblitemnm"), Label)
            Dim lblunitPrice As Label = TryCast(gvRow.Cells(0).FindControl("lblunitPrice"), Label)
            Dim lblwrhse As Label = TryCast(gvRow.Cells(0).FindControl("lblwrhse"), Label)
            Dim lblUoMCode As Label = TryCast(gvRow.Cells(0).FindControl("lblUoMCode"), Label)
            Dim lblbasedfrom As Label = TryCast(gvRow.Cells(0).FindControl("lblbasedfrom"), Label)
            Dim lblbasedTransNo As Label = TryCast(gvRow.Cells(0).FindControl("lblbasedTransNo"), Label)
            Dim lblcurrencyCode As Label = TryCast(gvRow.Cells(0).FindControl("lblcurrencyCode"), Label)
            Dim lblexchangeRate As Label = TryCast(gvRow.Cells(0).FindControl("lblexchangeRate"), Label)
            Dim lbldiscount As Label = TryCast(gvRow.Cells(0).FindControl("lbldiscount"), Label)
            Dim lblinventoryUoM As Label = TryCast(gvRow.Cells(0).FindControl("lblinventoryUoM"), Label)
            Dim lbltaxCode As Label = TryCast(gvRow.Cells(0).FindControl("lbltaxCode"), Label)
            Dim lbltaxAmount As Label = TryCast(gvRow.Cells(0).FindControl("lbltaxAmount"), Label)
            Dim lbllineTotalLocal As Label = TryCast(gvRow.Cells(0).FindControl("lbllineTotalLocal"), Label)
            Dim lbllineCurrency As Label = TryCast(gvRow.Cells(0).FindControl("lbllineCurrency"), Label)
            Dim lbllineTotalForeign As Label = TryCast(gvRow.Cells(0).FindControl("lbllineTotalForeign"), Label)
            Dim lblOcrCode As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode"), Label)
            Dim lblOcrCode2 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode2"), Label)
            Dim lblOcrCode3 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode3"), Label)
            Dim lblOcrCode4 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode4"), Label)
            Dim lblOcrCode5 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode5"), Label)
            Dim lblbomID As Label = TryCast(gvRow.Cells(0).FindControl("lblbomID"), Label)
            Dim lbllineNum As Label = TryCast(gvRow.Cells(0).FindControl("lbllineNum"), Label)
            Dim lblpack As Label = TryCast(gvRow.Cells(0).FindControl("lblitemsPerUnit"), Label)
            Dim onHand As String
            onHand = gvRow.Cells(4).Text
            Dim onOrder As String
            onOrder = gvRow.Cells(5).Text
            Dim isComitted As String
            isComitted = gvRow.Cells(6).Text
            Dim invntItem As String
            invntItem = gvRow.Cells(7).Text
            Dim aveSales As String
            aveSales = gvRow.Cells(8).Text
            Dim suggsOrdpcsCell As String
            suggsOrdpcsCell = gvRow.Cells(9).Text
            Dim Aveweeklysales As String
            Aveweeklysales = gvRow.Cells(10).Text
            Dim suggsOrdpcs1 As String
            suggsOrdpcs1 = gvRow.Cells(11).Text
            Dim suggsOrdcse As String
            suggsOrdcse = gvRow.Cells(12).Text


            ' Only unchecked rows are copied. The values come from cell text and template labels,
            ' as the grid rendered them.
            If chk.Checked = False Then
                Dim itmCode1 As String = itmcode

                Dim transno1 As String = transno

                Dim buffer1 As String = txtBuffer.Text

                Dim transNo2 As String = lblTransNo1.Text

                Dim suggsOrdpcs2 As String = suggsOrdpcs.Text

                Dim serno1 As String = lblserno.Text
                Dim itemnm1 As String = lblitemnm.Text
                Dim unitPrice1 As String = lblunitPrice.Text
                Dim wrhse1 As String = lblwrhse.Text
                Dim UoMCode1 As String = lblUoMCode.Text
                Dim basedfrom1 As String = lblbasedfrom.Text
                Dim basedtransNo1 As String = lblbasedTransNo.Text
                Dim currencycode1 As String = lblcurrencyCode.Text
                Dim exchangerate1 As String = lblexchangeRate.Text
                Dim discount1 As String = lbldiscount.Text
                Dim Invntuom1 As String = lblinventoryUoM.Text
                Dim taxcode1 As String = lbltaxCode.Text
                Dim taxamount1 As String = lbltaxAmount.Text
                Dim lineTotallocal1 As String = lbllineTotalLocal.Text
                Dim linecurrency1 As String = lbllineCurrency.Text
                Dim linetotalForeign1 As String = lbllineTotalForeign.Text

                Dim ocrcode1 As String = lblOcrCode.Text
                Dim ocrcode2 As String = lblOcrCode2.Text
                Dim ocrcode3 As String = lblOcrCode3.Text
                Dim ocrcode4 As String = lblOcrCode4.Text
                Dim ocrcode5 As String = lblOcrCode5.Text

                Dim bomid1 As String = lblbomID.Text
                Dim lineNum1 As String = lbllineNum.Text
                Dim perunit2 As String = lblpack.Text

                Dim onHand1 As String = onHand
                Dim onOrder1 As String = onOrder
                Dim isComitted1 As String = isComitted
                Dim invntItem1 As String = invntItem
                Dim aveSales1 As String = aveSales
                Dim aveweekly_sales1 As String = Aveweeklysales
                Dim suggsOrdpcs3 As String = suggsOrdpcs1
                Dim suggsOrdcse1 As String = suggsOrdcse

                ' Rows.Add fills columns by position, so the argument order is what decides which
                ' column each value lands in.
                dt.Rows.Add(itmCode1, transno1, transNo2, buffer1, serno1, itemnm1, unitPrice1, wrhse1, UoMCode1, basedfrom1, basedtransNo1, currencycode1, exchangerate1, discount1, Invntuom1, taxcode1, taxamount1, lineTotallocal1, linecurrency1, linetotalForeign1, ocrcode1, ocrcode2, ocrcode3, ocrcode4, ocrcode5, bomid1, lineNum1, perunit2, onHand1, onOrder1, isComitted1, invntItem1, aveSales1, suggsOrdpcs2, aveweekly_sales1, suggsOrdpcs3, suggsOrdcse1)

            End If

        Next
        ' After rebinding, the new rows start with their edit boxes disabled.
        gvList.DataSource = dt
        gvList.DataBind()
        EnableDisableGvList(False)


    End Sub

    ''' <summary>
    ''' Changing the vendor grid's page re-runs the search with whatever is in the search box now.
    ''' </summary>
    Protected Sub gvCustomerList_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvCustomerList.PageIndex = e.NewPageIndex
        populateVendor()
    End Sub
End Class
