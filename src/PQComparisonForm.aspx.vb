' Turns one open purchase-quotation line into a new purchase order and updates the stock and
' source documents that depend on it. The item search popup lists open purchase-request lines.
' Picking one stores that request's number and line ID in txtTransNo and txtLineID. Those two
' boxes carry the selection across postbacks, and PopulateItems uses them as its filter.
' btnApplyChanges_Click makes sure exactly one quotation row is checked and then calls CreatePO.
' CreatePO writes the PO header and lines, raises on-order quantities, and reduces open quantities
' on the quotation and the request, closing headers that run out. Every query is built as text,
' with string values passed through SqlText, and all of them use the database, branch and user
' held in Session.
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PQComparisonForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string when the text is not numeric, for example "" or "abc". Otherwise the
    ''' value is converted to Double and formatted with the composite format pattern held in
    ''' Session("Q_FormatQty").
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim rValue As String = ""

        If IsNumeric(iValue) Then
            rValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return rValue
    End Function

    ''' <summary>
    ''' Formats the value with the pattern in Session("Q_FormatPrice"); with a pattern such as
    ''' {0:N2}, 1234.5 becomes "1,234.50".
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim rValue As String = ""

        If IsNumeric(iValue) Then
            rValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If

        Return rValue
    End Function

    ''' <summary>
    ''' Formats the value with the pattern in Session("Q_FormatPercent"), the same way DisplayPrice
    ''' does.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim rValue As String = ""

        If IsNumeric(iValue) Then
            rValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        Return rValue
    End Function

    ''' <summary>
    ''' Nothing and DBNull both become an empty string, so the query receives '' rather than
    ''' failing. Any other value is converted to String and escaped by MySqlHelper.EscapeString, so
    ''' it can sit inside the single-quoted literals these queries build.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

    ''' <summary>
    ''' Init runs before Load on every request, postbacks included, so the login check and the
    ''' master-page labels are applied each time.
    ''' </summary>
    Private Sub PQComparisonForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Purchase Quotation Comparison Report")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request resets the form; on postbacks the text boxes and grids keep their
        ' view state, so a selection made earlier survives.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing session key reads as Nothing. Response.Redirect with one argument ends the
        ' response, so the label code below never runs for a user who is not logged in.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'User validation
        Dim ctl As New Label

        ' FindControl returns a Control, which is assigned to the Label variable. If the master
        ' page lacks a control with this ID, ctl is Nothing and setting Text throws.
        ctl = Page.Master.FindControl("lblName")
        ctl.Text = Session("usernm")

        ctl = Page.Master.FindControl("lblBranch")
        ctl.Text = Session("brnme")

        ctl = Page.Master.FindControl("lblDepartment")
        ctl.Text = Session("departmentName")

        ctl = Page.Master.FindControl("lblModule")
        ctl.Text = mTitle

    End Sub

    ''' <summary>
    ''' Prepares a blank form for the first request: fields cleared, the search link shown through
    ''' its inline display style, and focus placed on the item code box.
    ''' </summary>
    Public Sub LoadData()
        ClearFields()
        EnableFields(True)
        lnkSearchCustomer.Style("display") = "inline"
        txtItemCode.Focus()
        btnApplyChanges.Enabled = True

    End Sub

    ''' <summary>
    ''' Lists quotation lines that can still be converted: header status Open, openQty above zero,
    ''' and based on the purchase-request line named in txtTransNo and txtLineID. Because the WHERE
    ''' clause tests h.status, lines without a header drop out despite the LEFT JOIN. lineTotal
    ''' takes the local total when lineCurrency is 'PHP' and the foreign total otherwise, then MySQL
    ''' FORMAT turns it into text with six decimals and thousands separators, e.g. 1234.5 becomes
    ''' 1,234.500000. When both boxes are empty, only lines whose based fields are blank can match.
    ''' </summary>
    Public Sub PopulateItems()
        Dim dt As New DataTable
        Dim gh As New BasePage
        Dim tsql As String = ""

        tsql = "select h.vendorCode, " & _
               "       v.vendorName, " & _
               "       p.itemcd, " & _
               "       i.itmnme as itemnm, " & _
               "       p.transNo, " & _
               "       p.unitPrice, " & _
               "       p.qty, " & _
               "       p.openQty as openQty, " & _
               "       ifnull(p.UoMCode,'') as UoMCode, " & _
               "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
               "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
               "       ifnull(p.bomID,'0') as bomID, " & _
               "       ifnull(p.bomClass,'') as bomClass, " & _
               "       p.discount, " & _
               "       p.inventoryUoM, " & _
               "       p.ItemsPerUnit, " & _
               "       p.taxCode, " & _
               "       p.taxAmount, " & _
               "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
               " else p.lineTotalForeign end),0)),6) as lineTotal, " & _
               "       p.lineCurrency, " & _
               "       p.currencyCode, " & _
               "       p.wrhse, " & _
               "       p.lineID " & _
               "From purchasequotationl p " & _
               "Left Join purchasequotationh h on p.transNo=h.transNo " & _
               "Left Join vendor v on v.code=h.vendorCode " & _
               "Left Join Item I on p.itemcd = I.itmcode " & _
               "where h.`status` = 'Open' " & _
               "       and ifnull(p.openQty,0) > 0 " & _
               "       and p.basedFrom='PR' " & _
               "       and p.basedTransNo='" & SqlText(txtTransNo.Text) & "' " & _
               "       and p.basedLineID='" & SqlText(txtLineID.Text) & "' " & _
               "Order by p.dtAdded  "
        ' The rows are ordered by dtAdded, so the earliest quotation line for the request appears
        ' first in gvList.
        dt = gh.GetSQLQuery(tsql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Only the six text boxes are reset; gvList keeps its rows until PopulateItems runs again.
    ''' </summary>
    Public Sub ClearFields()
        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtDepartment.Text = ""
        txtTransNo.Text = ""
        txtLineID.Text = ""
        txtVendorCode.Text = ""
    End Sub

    ''' <summary>
    ''' Called by LoadData with True; callers depend on it not throwing.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' The script calls the client-side AlertMessage function with both texts inside single quotes.
    ''' Because the key "Alert" is the same for every call, only the first message registered during
    ''' a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        '   In Code-Behind File to Show MODAL POPUP        
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    ''' <summary>
    ''' Finds vendors whose name contains the search text or whose code equals it exactly, then
    ''' reopens the vendor popup on the client. In the LIKE part the backslash is doubled before
    ''' escaping. For input a\b, Replace gives a\\b and EscapeString gives a\\\\b. The SQL literal
    ''' then reads a\\b, which LIKE matches as the literal text a\b. A % or _ typed by the user
    ''' still acts as a wildcard. Empty text gives '%%', which matches every vendor with a non-null
    ''' name.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim gh As New BasePage
        Dim tsql As String = ""

        tsql = "select vendorname as customerName, " & _
               "       code, " & _
               "       ifnull(paymentTerms,'') as paymentTerms, " & _
               "       ifnull(currencyCode,'PHP') as currencyCode " & _
               "From vendor  " & _
               "where vendorname like '%" & SqlText(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
               "   or code = '" & SqlText(Trim(txtSearchCustomer.Text)) & "' " & _
               "Order by vendorname "
        dt = gh.GetSQLQuery(tsql, Session("dbName"))

        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ' Registering this script after DataBind reopens the search popup on the client, so the
        ' refreshed grid stays visible after the postback.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' The cells are read by position. The code is HTML-decoded because the grid encodes cell
        ' text, for example & becomes &amp;.
        Dim mCode As String = gvCustomerList.SelectedRow.Cells(0).Text
        ' The name, payment terms and currency are read here, but only the code is copied to the
        ' form.
        Dim mCustomer As String = gvCustomerList.SelectedRow.Cells(1).Text
        Dim mPaymentTerms As String = gvCustomerList.SelectedRow.Cells(2).Text
        Dim mCurrencyCode As String = gvCustomerList.SelectedRow.Cells(3).Text

        txtVendorCode.Text = HttpUtility.HtmlDecode(mCode)

        ' Closes the vendor popup on the client after the code has been placed in txtVendorCode.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Lists up to 100 open purchase-request lines for purchasable items of type 'Items' whose name
    ''' contains the search text or whose code matches exactly. The test on l.openQty in the WHERE
    ''' clause drops items that have no request line, so each row is one request line. Rows are
    ''' sorted by department, then lineID. Backslash and wildcard handling follow
    ''' btnSearchCustomer_Click. ReloadSearchList runs the same query, so the two must be changed
    ''' together.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim gh As New BasePage
        Dim tsql As String = ""

        tsql = "select l.lineID, " & _
               "       h.transNo, " & _
               "       h.department, " & _
               "       i.itmnme, " & _
               "       i.itmcode " & _
               "From Item i " & _
               "left Join purchaserequestl l on i.itmcode=l.itemcd " & _
               "left Join purchaserequesth h on h.transNo=l.transNo " & _
               "where (i.itmnme like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
               "        or i.itmcode = '" & SqlText(Trim(txtSearchItem.Text)) & "') " & _
               "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " & _
               "   and l.openQty > 0 " & _
               "Order by h.department, l.lineID Limit 100 "
        dt = gh.GetSQLQuery(tsql, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged
        ' The cells are read by position and assume the grid columns follow the query order:
        ' lineID, transNo, department, then the two item columns.
        Dim mId As String = gvItemList.SelectedRow.Cells(0).Text
        Dim mTransNo As String = gvItemList.SelectedRow.Cells(1).Text

        txtItemCode.Text = gvItemList.SelectedRow.Cells(3).Text
        txtDescription.Text = gvItemList.SelectedRow.Cells(4).Text
        txtDepartment.Text = gvItemList.SelectedRow.Cells(2).Text
        ' txtTransNo and txtLineID become the request keys that PopulateItems filters on and that
        ' the quotation lines' basedTransNo and basedLineID must match.
        txtTransNo.Text = gvItemList.SelectedRow.Cells(1).Text
        txtLineID.Text = gvItemList.SelectedRow.Cells(0).Text

        ' One script block closes the item search popup and opens the edit popup, so the user goes
        ' straight to the quotation list.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Every row of gvList must contain a CheckBox with ID chkPQ, or DirectCast fails. counter
    ''' counts the checked rows, and tempCounter keeps the index of the last checked one. For
    ''' example, with four rows and only row 2 checked, counter is 1 and tempCounter is 2. With rows
    ''' 1 and 3 checked, counter is 2 and the multiple-selection message is shown.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnApplyChanges.Click
        Dim counter As Int32 = 0
        Dim tempCounter As Int32 = 0
        Dim tempIndex As Int32 = 0

        For Each row As GridViewRow In gvList.Rows
            Dim Dcheck As CheckBox = DirectCast(row.FindControl("chkPQ"), CheckBox)
            If Dcheck.Checked = True Then
                counter = counter + 1
                tempCounter = tempIndex
            End If
            tempIndex = tempIndex + 1
        Next

        If counter = 0 Then 'No record selected
            ShowPopupMessage("Please select a record.", "No record selected")
        ElseIf counter > 1 Then 'Multiple selected
            ShowPopupMessage("You have selected multiple records. Kindly select only one record.", "Multiple Records selected")
        ElseIf counter = 1 Then
            ' Used only when exactly one row is checked. The row's lblLineID label gives the
            ' quotation line ID, and the text of its second cell is passed to CreatePO as the
            ' vendor code argument.
            Dim txtLineId As Label = DirectCast(gvList.Rows(tempCounter).FindControl("lblLineID"), Label)
            Dim txtPQTransNo As String = gvList.Rows(tempCounter).Cells(1).Text
            Dim dt As New DataTable
            Dim gh As New BasePage
            Dim tsql As String = ""

            ' The quotation line is looked up by lineID alone. Its item, quotation number and
            ' purchase-request keys feed CreatePO.
            tsql = "Select lineID, " & _
                   "       transNo, " & _
                   "       itemcd,  " & _
                   "       basedTransNo, " & _
                   "       basedLineID " & _
                   "From purchasequotationl Where lineID = '" & SqlText(txtLineId.Text) & "' "
            dt = gh.GetSQLQuery(tsql, Session("dbName"))

            ' Only the first returned row is used. If the lookup returns no rows, no PO is created
            ' and no message is shown.
            For Each dRow As Object In dt.Rows
                CreatePO(dRow("itemcd"), txtPQTransNo, dRow("transNo"), dRow("lineID"), dRow("basedTransNo"), dRow("basedLineID"))
                Exit For
            Next

        End If
    End Sub

    Protected Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        ' Rebuilds gvList from the request keys currently in txtTransNo and txtLineID.
        PopulateItems()
    End Sub

    Protected Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ' Clears only the text boxes; gvList keeps showing its previous rows.
        ClearFields()
    End Sub

    ''' <summary>
    ''' Works in a fixed order. It takes a new PO number, copies the quotation header, copies the
    ''' quotation line, then re-reads the new PO lines to update stock and the source documents. The
    ''' number is generated first so that the header and line inserts share it. If the quotation
    ''' header query returns nothing, no PO header is written, but the line steps still run.
    ''' </summary>
    Sub CreatePO(ByVal mItemcode As String, ByVal mVendorCode As String, ByVal mTransNo As String, ByVal mLineID As String, ByVal basedTransNo As String, ByVal basedLineID As String)
        Dim tsql As String = ""
        Dim gh As New BasePage
        Dim dt As New DataTable
        Dim mNewTransNo As String = GenerateNewTransNo()

        tsql = "select    transno, " & _
               "   brcode, " & _
               "   status, " & _
               "   transDate, " & _
               "   remarks, " & _
               "   deliveryDate, " & _
               "   documentDate, " & _
               "   vendorCode, " & _
               "   p.currencyCode, " & _
               "   ifnull(p.exchangeRate,1) as exchangeRate, " & _
               "   ifnull(v.vendorName,'') as vendorName, " & _
               "   p.paymentTerms, " & _
               "   vendorRefNo, " & _
               "   totalBeforeDiscount, " & _
               "   discount, " & _
               "   freight, " & _
               "   docType, " & _
               "   tax, " & _
               "   buyer, " & _
               "   totalPaymentDue " & _
               "From purchasequotationh p " & _
               "Left Join vendor V on p.vendorCode = V.code " & _
               "Where p.transno='" & SqlText(Trim(mTransNo)) & "'"

        dt = gh.GetSQLQuery(tsql, Session("dbName"))

        For Each dRow As Object In dt.Rows
            ' Only one header is inserted, because of the Exit For below. The transaction and
            ' document dates are set to today, while the delivery date comes from the quotation.
            ' CDate fails if that date is null. The remarks gain a new line "Based from:" followed
            ' by the quotation number. The vendor code comes from the mVendorCode parameter, not
            ' from the quotation header. PurchaseRequisition and PurchaseOrderReference are left
            ' blank.
            tsql = "Insert Into purchaseorderh (" & _
                    " transno, " & _
                    " brcode, " & _
                    " status, " & _
                    " transDate, " & _
                    " deliveryDate, " & _
                    " documentDate, " & _
                    " vendorcode, " & _
                    " doctype, " & _
                    " vendorRefNo, " & _
                    " remarks, " & _
                    " totalBeforeDiscount, " & _
                    " discount, " & _
                    " freight, " & _
                    " tax, " & _
                    " totalPaymentDue, " & _
                    " buyer, " & _
                    " PurchaseRequisition, " & _
                    " PurchaseOrderReference, " & _
                    " paymentTerms, " & _
                    " currencyCode, " & _
                    " exchangerate, " & _
                    " dtAdded, " & _
                    " addedByuser " & _
                    " ) Values ( " & _
                    " '" & SqlText(Trim(mNewTransNo)) & "', " & _
                    " '" & SqlText(Session("brcode")) & "', " & _
                    " 'Open', " & _
                    " '" & Format(Now, "yyyy-MM-dd") & "', " & _
                    " '" & Format(CDate(dRow("deliveryDate")), "yyyy-MM-dd") & "', " & _
                    " '" & Format(Now, "yyyy-MM-dd") & "', " & _
                    " '" & SqlText(Trim(mVendorCode)) & "', " & _
                    " '" & SqlText(dRow("doctype")) & "', " & _
                    " '" & SqlText(Trim(dRow("vendorRefNo"))) & "', " & _
                    " '" & SqlText(Trim(dRow("remarks")) & vbCrLf & "Based from:" & mTransNo) & "', " & _
                    " '" & CDbl(dRow("totalBeforeDiscount")) & "', " & _
                    " '" & CDbl(dRow("discount")) & "', " & _
                    " '" & CDbl(dRow("freight")) & "', " & _
                    " '" & CDbl(dRow("tax")) & "', " & _
                    " '" & CDbl(dRow("totalPaymentDue")) & "', " & _
                    " '" & SqlText(dRow("buyer")) & "', " & _
                    " '" & Replace("", "'", "''") & "', " & _
                    " '" & Replace("", "'", "''") & "', " & _
                    " '" & SqlText(dRow("paymentTerms")) & "', " & _
                    " '" & SqlText(dRow("currencyCode")) & "', " & _
                    " '" & CDbl(dRow("exchangeRate")) & "', " & _
                    " now(), " & _
                    " '" & SqlText(Session("usercd")) & "' " & _
                    " ) "
            gh.RunSQL(tsql, Session("dbName"))
            Exit For
        Next

        ' Selects the quotation line being converted, with its BOM and ocrCode columns defaulted
        ' when null and isSalesBom taken from the item.
        tsql = "select p.serNo, " & _
               "       p.itemcd, " & _
               "       p.itemnm, " & _
               "       p.openqty, " & _
               "       p.uomCode, " & _
               "       p.unitprice, " & _
               "       p.currencyCode, " & _
               "       p.exchangeRate, " & _
               "       p.qty, " & _
               "       p.lnstatus, " & _
               "       p.wrhse, " & _
               "       p.UoMCode, " & _
               "       p.discount, " & _
               "       p.inventoryUOM, " & _
               "       p.ItemsPerUnit, " & _
               "       p.taxCode, " & _
               "       p.taxAmount, " & _
               "       p.lineTotalLocal, " & _
               "       p.lineCurrency, " & _
               "       p.lineTotalForeign, " & _
               "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
               "       ifnull(p.bomID,0) as bomID, " & _
               "       ifnull(p.bomClass,'') as bomClass, " & _
               "       ifnull(ocrCode,'') as ocrCode, " & _
               "       ifnull(ocrCode2,'') as ocrCode2, " & _
               "       ifnull(ocrCode3,'') as ocrCode3, " & _
               "       ifnull(ocrCode4,'') as ocrCode4, " & _
               "       ifnull(ocrCode5,'') as ocrCode5 " & _
               "From purchasequotationl p " & _
               "Left Join Item I on p.itemcd = I.itmcode " & _
               "where p.lineID ='" & SqlText(mLineID) & "' "

        dt = gh.GetSQLQuery(tsql, Session("dbName"))
        For Each dRow As Object In dt.Rows
            ' Both qty and openqty on the PO line take the quotation line's openqty, so the PO
            ' covers only what is still open. For example, a quotation line with qty 10 and
            ' openQty 4 gives a PO line of 4. Each line is marked 'POSTED' and basedFrom 'PQ',
            ' with basedTransNo set to the quotation number, so the PQ branch further down runs
            ' for these lines.
            tsql = "Insert Into purchaseOrderl (" & _
                    " transno, " & _
                    " brcode, " & _
                    " usercd, " & _
                    " serno, " & _
                    " itemcd, " & _
                    " itemnm, " & _
                    " unitprice, " & _
                    " currencyCode, " & _
                    " exchangeRate, " & _
                    " qty, " & _
                    " openqty, " & _
                    " lnstatus, " & _
                    " wrhse, " & _
                    " UoMCode, " & _
                    " discount, " & _
                    " inventoryUOM, " & _
                    " ItemsPerUnit, " & _
                    " taxCode, " & _
                    " taxAmount, " & _
                    " lineTotalLocal, " & _
                    " lineCurrency, " & _
                    " lineTotalForeign, " & _
                    " basedFrom, " & _
                    " basedTransNo, " & _
                    " bomID, " & _
                    " bomClass, " & _
                    " ocrCode, " & _
                    " ocrCode2, " & _
                    " ocrCode3, " & _
                    " ocrCode4, " & _
                    " ocrCode5 " & _
                    " ) Values ( " & _
                    " '" & SqlText(mNewTransNo) & "', " & _
                    " '" & SqlText(Session("brcode")) & "', " & _
                    " '" & SqlText(Session("usercd")) & "', " & _
                    " '" & SqlText(Trim(dRow("itemcd"))) & "', " & _
                    " '" & SqlText(Trim(dRow("itemcd"))) & "', " & _
                    " '" & SqlText(Trim(dRow("itemnm"))) & "', " & _
                    " '" & CDbl(dRow("unitprice")) & "', " & _
                    " '" & SqlText(dRow("currencyCode")) & "', " & _
                    " '" & CDbl(dRow("exchangeRate")) & "', " & _
                    " '" & CDbl(dRow("openqty")) & "', " & _
                    " '" & CDbl(dRow("openqty")) & "', " & _
                    " 'POSTED', " & _
                    " '" & SqlText(dRow("wrhse")) & "', " & _
                    " '" & SqlText(dRow("UoMCode")) & "', " & _
                    " '" & SqlText(dRow("discount")) & "', " & _
                    " '" & SqlText(dRow("inventoryUOM")) & "', " & _
                    " '" & SqlText(dRow("ItemsPerUnit")) & "', " & _
                    " '" & SqlText(dRow("taxCode")) & "', " & _
                    " '" & SqlText(dRow("taxAmount")) & "', " & _
                    " '" & SqlText(dRow("lineTotalLocal")) & "', " & _
                    " '" & SqlText(dRow("lineCurrency")) & "', " & _
                    " '" & SqlText(dRow("lineTotalForeign")) & "', " & _
                    " 'PQ', " & _
                    " '" & SqlText(mTransNo) & "', " & _
                    " '" & SqlText(dRow("bomID")) & "', " & _
                    " '" & SqlText(dRow("bomClass")) & "', " & _
                    " '" & SqlText(dRow("ocrCode")) & "', " & _
                    " '" & SqlText(dRow("ocrCode2")) & "', " & _
                    " '" & SqlText(dRow("ocrCode3")) & "', " & _
                    " '" & SqlText(dRow("ocrCode4")) & "', " & _
                    " '" & SqlText(dRow("ocrCode5")) & "' " & _
                    " ) "
            gh.RunSQL(tsql, Session("dbName"))
        Next

        Dim dtl As New DataTable
        Dim dtExists As New DataTable

        ' Re-reads the lines just inserted under the new number, so the stock and document updates
        ' below use the values actually stored. itemsperunit falls back to 1 when it is null.
        tsql = " Select qty, unitprice, wrhse, " & _
               "        serNo, " & _
               "        ifnull(basedFrom,'') as basedFrom, " & _
               "        ifnull(basedTransNo,'') as basedTransNo, " & _
               "        ifnull(wrhse,'') as wrhse, " & _
               "        ifnull(itemsperunit,'1') as itemsperunit, " & _
               "        itemcd  " & _
               "From purchaseorderl   " & _
               "where transno='" & SqlText(Trim(mNewTransNo)) & "' "
        dtl = gh.GetSQLQuery(tsql, Session("dbName"))

        For Each dRow As Object In dtl.Rows
            ' mIPU converts order units to inventory units. For example, qty 4 with itemsperunit
            ' 12 adds 48 to onOrder.
            Dim mIPU As Double = dRow("itemsperunit")

            Dim ds As New DataSet

            tsql = " Select itemcode  " & _
                   "From itemBranch   " & _
                   "where itemcode='" & SqlText(Trim(dRow("itemcd"))) & "' " & _
                   "   and brcode ='" & SqlText(Trim(Session("brcode"))) & "' " & _
                   "   and warehouse ='" & SqlText(Trim(dRow("wrhse"))) & "' "
            ' Looks for an itemBranch row for this item, branch and warehouse. If there is none,
            ' one is created with onHand and isComitted at 0 and onOrder set to the converted
            ' quantity. If there is one, its onOrder is increased by that amount.
            dtExists = gh.GetSQLQuery(tsql, Session("dbName"))
            If dtExists.Rows.Count = 0 Then
                tsql = "Insert into itemBranch (" & _
                       " itemcode, " & _
                       " brcode, " & _
                       " warehouse, " & _
                       " onHand, " & _
                       " isComitted, " & _
                       " onOrder, " & _
                       " stat " & _
                       " ) Values ( " & _
                       " '" & SqlText(Trim(dRow("itemcd"))) & "', " & _
                       " '" & SqlText(Session("brcode")) & "', " & _
                       " '" & SqlText(Trim(dRow("wrhse"))) & "', " & _
                       " '0', " & _
                       " '0', " & _
                       " '" & CDbl(dRow("qty")) * mIPU & "', " & _
                       " '1' " & _
                       " ) "
                gh.RunSQL(tsql, Session("dbName"))
            Else
                tsql = "Update itemBranch set " & _
                       "   onOrder = (onOrder + " & (CDbl(dRow("qty")) * mIPU) & ") " & _
                       " where itemcode='" & SqlText(Trim(dRow("itemcd"))) & "'    and brcode ='" & SqlText(Trim(Session("brcode"))) & "' " & _
                       "   and warehouse ='" & SqlText(Trim(dRow("wrhse"))) & "' "
                gh.RunSQL(tsql, Session("dbName"))
            End If

            ' The item master's onOrder rises by the same converted quantity. lastPurchasedPrice
            ' is overwritten with this line's unit price.
            tsql = "Update item set " & _
                   "   onOrder = (onOrder + " & (CDbl(dRow("qty")) * mIPU) & "), " & _
                   "   lastPurchasedPrice = '" & CDbl(dRow("unitprice")) & "' " & _
                   " where itmcode='" & SqlText(Trim(dRow("itemcd"))) & "' "
            gh.RunSQL(tsql, Session("dbName"))

            ' Reduces the quotation line's openQty by the ordered quantity, then raises any
            ' negative result back to 0. For example, openQty 4 minus qty 4 leaves 0, and openQty
            ' 4 minus qty 6 first gives -2 and is then set to 0.
            If dRow("basedFrom") = "PQ" Then
                tsql = "Update purchaseQuotationl set " & _
                       "   openQty = (openQty - " & CDbl(dRow("qty")) & ") " & _
                       " where lineID='" & SqlText(Trim(mLineID)) & "' " & _
                       "   and transNo ='" & SqlText(Trim(dRow("basedTransNo"))) & "'"
                gh.RunSQL(tsql, Session("dbName"))

                tsql = "Update purchaseQuotationl set " & _
                       "   openQty = 0 " & _
                       " where lineID='" & SqlText(Trim(mLineID)) & "' " & _
                       "   and transNo ='" & SqlText(Trim(dRow("basedTransNo"))) & "'" & _
                       "   and openQty < 0 "
                gh.RunSQL(tsql, Session("dbName"))

                ' Recomputes the quotation header from the sum of openQty over all its lines. A
                ' sum of 0 sets it to Closed; lines at 0 and 3 give 3 and keep it Open. dtClosed
                ' and closedByuser are written in both cases, but only on headers that are not
                ' already Closed.
                tsql = "Update purchaseQuotationh set " & _
                       "   `status` = (Case ifnull((Select sum(openQty) " & _
                       "                           From purchaseQuotationl  " & _
                       "                           Where TransNo = '" & SqlText(Trim(dRow("basedTransNo"))) & "'),0) " & _
                       "                   When 0 then 'Closed' " & _
                       "                   Else 'Open' " & _
                       "              End), " & _
                       "   dtClosed = now(), " & _
                       "   closedByuser = '" & SqlText(Session("usercd")) & "', " & _
                       "   closedFromModule = 'Purchase Order' " & _
                       " where transNo ='" & SqlText(Trim(dRow("basedTransNo"))) & "' " & _
                       "   and `status` <> 'Closed' "
                gh.RunSQL(tsql, Session("dbName"))

                ' Every other quotation line based on the same purchase-request line loses its
                ' open quantity, so a competing quotation can no longer be converted for that
                ' request line. Lines are excluded by lineID only, not by quotation number.
                tsql = "Update purchaseQuotationl set " & _
                       "   openQty = 0 " & _
                       " where basedLineID='" & SqlText(Trim(basedLineID)) & "' " & _
                       "   and basedTransNo ='" & SqlText(Trim(basedTransNo)) & "' " & _
                       "   and lineID <> '" & SqlText(mLineID) & "'"
                gh.RunSQL(tsql, Session("dbName"))

                ' This must run after the zeroing above, because it sums all lines of each header
                ' that holds a competing line. It then sets those headers to Closed or Open.
                tsql = "Update purchaseQuotationh h " & _
                       "Left Join purchaseQuotationl l on h.transNo = l.transNo " & _
                       "set  " & _
                       "   h.`status` = (Case ifnull((Select sum(openQty) " & _
                       "                           From purchaseQuotationl  " & _
                       "                           Where TransNo = h.transNo),0) " & _
                       "                   When 0 then 'Closed' " & _
                       "                   Else 'Open' " & _
                       "              End), " & _
                       "   h.dtClosed = now(), " & _
                       "   h.closedByuser = '" & SqlText(Session("usercd")) & "', " & _
                       "   h.closedFromModule = 'Purchase Order' " & _
                       " where l.basedLineID='" & SqlText(Trim(basedLineID)) & "' " & _
                       "   and l.basedTransNo ='" & SqlText(Trim(basedTransNo)) & "' " & _
                       "   and l.lineID <> '" & SqlText(mLineID) & "' " & _
                       "   and h.`status` <> 'Closed' "
                gh.RunSQL(tsql, Session("dbName"))
            End If

            ' Runs only when the quotation line names a purchase request. The request line's
            ' openQty drops by the ordered quantity and is raised back to 0 if it goes negative.
            ' For example, openQty 10 minus qty 4 leaves 6.
            If Trim(basedTransNo) <> "" Then
                tsql = "Update purchaserequestl set " & _
                       "   openQty = (openQty - " & CDbl(dRow("qty")) & ") " & _
                       " where lineID='" & SqlText(Trim(basedLineID)) & "' " & _
                       "   and transNo ='" & SqlText(Trim(basedTransNo)) & "'"
                gh.RunSQL(tsql, Session("dbName"))

                tsql = "Update purchaserequestl set " & _
                       "   openQty = 0 " & _
                       " where lineID='" & SqlText(Trim(basedLineID)) & "' " & _
                       "   and transNo ='" & SqlText(Trim(basedTransNo)) & "'" & _
                       "   and openQty < 0 "
                gh.RunSQL(tsql, Session("dbName"))

                ' Uses the same sum rule as the quotation header: the request closes when its
                ' lines' open quantities add up to 0 and stays Open otherwise. Headers already
                ' Closed are left untouched.
                tsql = "Update purchaserequesth p " & _
                       "set  " & _
                       "   p.`status` = (Case ifnull((Select sum(openQty) " & _
                       "                           From purchaserequestl  " & _
                       "                           Where TransNo = '" & SqlText(Trim(basedTransNo)) & "'),0) " & _
                       "                   When 0 then 'Closed' " & _
                       "                   Else 'Open' " & _
                       "              End), " & _
                       "   p.dtClosed = now(), " & _
                       "   p.closedByuser = '" & SqlText(Session("usercd")) & "', " & _
                       "   p.closedFromModule = 'Purchase Order' " & _
                       " where p.transNo ='" & SqlText(Trim(basedTransNo)) & "' " & _
                       "   and p.`status` <> 'Closed' "
                gh.RunSQL(tsql, Session("dbName"))
            End If


        Next

        ' After the message is registered, the text boxes are cleared. PopulateItems then runs
        ' with empty keys, and the item list is rebuilt so that request lines now at 0 no longer
        ' appear.
        ShowPopupMessage("PO Successfully Created. PO TransNo is " & mNewTransNo & ".", "PO Created!")
        ClearFields()
        PopulateItems()
        ReloadSearchList()
    End Sub

    ''' <summary>
    ''' Clears the search box and then runs the btnSearchItem_Click query with empty text. The
    ''' pattern becomes '%%', so the grid shows the first 100 open request lines for any name,
    ''' without reopening the popup.
    ''' </summary>
    Public Sub ReloadSearchList()
        Dim dt As New DataTable
        Dim gh As New BasePage
        Dim tsql As String = ""

        txtSearchItem.Text = ""
        tsql = "select l.lineID, " & _
               "       h.transNo, " & _
               "       h.department, " & _
               "       i.itmnme, " & _
               "       i.itmcode " & _
               "From Item i " & _
               "left Join purchaserequestl l on i.itmcode=l.itemcd " & _
               "left Join purchaserequesth h on h.transNo=l.transNo " & _
               "where (i.itmnme like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
               "        or i.itmcode = '" & SqlText(Trim(txtSearchItem.Text)) & "') " & _
               "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " & _
               "   and l.openQty > 0 " & _
               "Order by h.department, l.lineID Limit 100 "
        dt = gh.GetSQLQuery(tsql, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()
    End Sub

    ''' <summary>
    ''' Takes the last six characters of every PO number in the current branch, casts them to
    ''' unsigned, and adds 1 to the highest. The result is padded to six digits after "PO-" and the
    ''' branch code. For example, a highest suffix of 000041 in branch B01 gives PO-B01-000042. With
    ''' no POs in the branch, ifnull yields 0 and the first number ends in 000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dtD As New DataTable
        Dim sql As String = ""
        Dim iTransNo As Long = 0
        Dim gh As New BasePage

        sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
              "FROM purchaseorderh where brcode='" & SqlText(Session("brcode")) & "'"
        dtD = gh.GetSQLQuery(sql, Session("dbName"))

        ' MAX with ifnull returns a single row, so this loop reads it once.
        For Each dRow As Object In dtD.Rows
            iTransNo = dRow("MaxTrans")
            Exit For
        Next

        ' PadLeft only adds zeros and never shortens, so a counter above 999999 yields a longer
        ' suffix.
        GenerateNewTransNo = "PO" & "-" & Session("brcode") & "-" & (iTransNo + 1).ToString().PadLeft(6, "0"c)
    End Function

End Class
