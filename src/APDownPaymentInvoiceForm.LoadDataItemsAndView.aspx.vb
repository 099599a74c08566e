' Drives the page that shows an accounts-payable down-payment invoice. It fills the payment-terms
' list and the master-page header, then either prepares a blank new entry or reloads a saved one
' using the transaction number held in session. Lines not yet saved sit in apdownpaymentinvoicel
' with an empty transno, keyed by the session branch and user; saved lines carry their transaction
' number. PopulateItems binds the FG and unbundled lines to the grid and sums the RM and unbundled
' lines into the pre-discount total. ComputeTotalPaymentDue then cleans up the amount boxes and
' works out the payment due. Cancel deletes the unsaved rows before leaving.
Imports VBDBHelper.MySQLDataHelper
Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Web.UI.Page
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.Web.Services
Imports Newtonsoft
Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rebuilds the drop-down from active payment terms, sorted by code. Each item uses the code as
    ''' both text and value, so ViewData can pick a term by SelectedValue. Clearing first keeps
    ''' repeated calls from adding duplicates.
    ''' </summary>
    Public Sub PopulatePayentTerms()
        Dim dtb As DataTable = New DataTable()
        Dim base As New BasePage()
        Dim mySQL As String = ""

        mySQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dtb = base.GetSQLQuery(mySQL, Session("dbName"))
        cboPaymentTerms.Items.Clear()
        For Each DR In dtb.Rows

            cboPaymentTerms.Items.Add(New ListItem(DR("paymentTypeCode"), DR("paymentTypeCode")))
        Next
    End Sub
    ''' <summary>
    ''' The deletes run before InitializeSession, so they are keyed on the session values as they
    ''' stood while the page was open. The redirect then sends the user back to the list page.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("APDownpaymentInvoiceListForm.aspx")
    End Sub
    ''' <summary>
    ''' Chooses what to delete from the status label. For a Draft, it removes the header and its
    ''' lines for this session's transaction, branch and user. For any other status, it removes only
    ''' scratch lines whose transNo is empty, so rows with a real transaction number are not touched
    ''' by the else branch.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim mySQL As String = ""
        Dim base As New BasePage()

        If lblStatus.Text = "Draft" Then
            ' The header table is matched on draftNo, while the line table below uses transNo for
            ' the same session value.
            mySQL = "Delete from apdownpaymentinvoiceh Where draftNo='" & SqlText(Session("transNo")) & "' " _
                & "       and brCode = '" & SqlText(Session("brcode")) & "'" _
                & "       and addedByUser = '" & SqlText(Session("usercd")) & "'"
            base.RunSQL(mySQL, Session("dbName"))

            mySQL = "Delete from apdownpaymentinvoicel Where transNo='" & SqlText(Session("transNo")) & "' " _
                & "       and brCode = '" & SqlText(Session("brcode")) & "'" _
                & "       and usercd = '" & SqlText(Session("usercd")) & "'"
            base.RunSQL(mySQL, Session("dbName"))
        Else
            mySQL = "Delete from apdownpaymentinvoicel Where transNo='' " _
                & "       and brCode = '" & SqlText(Session("brcode")) & "'" _
                & "       and usercd = '" & SqlText(Session("usercd")) & "'"
            base.RunSQL(mySQL, Session("dbName"))
        End If
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' An absent or empty user code sends the visitor to the login page. Response.Redirect ends
        ' the response by default, so the header labels below are not filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim label As New Label

        ' Looks up the master page's header labels by ID and fills them with the user, branch,
        ' department and the module title passed in.
        label = Me.Page.Master.FindControl("lblName")
        label.Text = Session("usernm")
        label = Me.Page.Master.FindControl("lblBranch")
        label.Text = Session("brnme")
        label = Me.Page.Master.FindControl("lblDepartment")
        label.Text = Session("departmentName")
        label = Me.Page.Master.FindControl("lblModule")
        label.Text = mTitle
    End Sub

    ''' <summary>
    ''' Has two modes. With no session transaction, it sets up an editable new entry: today's dates,
    ''' a generated number, status "New" and a 100% down payment. Otherwise it shows the saved
    ''' document read-only. Either way it then loads the lines and decides whether the grid can be
    ''' edited.
    ''' </summary>
    Sub LoadData()

        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"

            lnkSearchCustomer.Style("display") = "inline"
            txtDownPaymentPercent.Text = "100"
            lblDPM.Text = "100"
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
            txtCustomerCode.Focus()
        Else
            EnableFields(False)
            ' txtTransNo must be set before ViewData, because ViewData finds the header by this
            ' text box, not by the session value.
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

            lnkSearchCustomer.Style("display") = "none"
        End If
        PopulateItems()

        ' Only new documents allow grid editing. When Session("EnableEdit") is "True" the grid
        ' starts locked with Edit List offered; otherwise the grid is editable with Apply Changes
        ' offered. Saved documents keep both buttons disabled.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = True
            Else
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            End If

        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Runs two queries for the current state. An unsaved entry reads scratch rows (transno and
    ''' lnstatus empty, this branch and user); a saved one reads rows by transno alone. The first
    ''' query keeps unbundled and FG rows for the grid. The second keeps unbundled and RM rows to
    ''' build the total.
    ''' </summary>
    Sub PopulateItems()
        Dim dtb As DataTable = New DataTable()
        Dim base As New BasePage()
        Dim MySQL As String = ""

        If Session("transNo") = "" Then
            ' For unsaved rows, openQty simply mirrors qty. On a BOM row, lineTotal sums price ×
            ' qty over every scratch row with the same bomID. For example, RM rows 2×50 and 1×30
            ' under bomID 7 give the FG row 130.000000. An unbundled row uses its own price × qty,
            ' and MySQL FORMAT with 6 gives six decimals.
            MySQL = "select p.serNo," _
            & "        p.itemcd," _
            & "        p.itemnm," _
            & "        p.qty," _
            & "        p.qty as openQty," _
            & "        ifnull(p.uomCode,'') as uomCode," _
            & "        ifnull(p.unitprice,0) as uprice," _
            & "        (ifnull(p.unitprice,0) * p.qty) as totalPrice, " _
            & "        i.manageItemBy," _
            & "        ifnull(p.bomID,'0') as bomID," _
            & "        ifnull(p.bomClass,'') as bomClass," _
            & "        format(ifnull((case ifnull(p.bomID,'0')" _
            & "            when 0 then (ifnull(p.unitPrice,0) * p.qty)" _
            & "            else (select sum((ifnull(unitPrice,0) * qty)) from apdownpaymentinvoicel where bomID=p.bomID and transno=''  and brcode='" & SqlText(Session("brcode")) & "'  and usercd='" & SqlText(Session("usercd")) & "' ) " _
            & "       end),0),6)  as lineTotal " _
            & "From apdownpaymentinvoicel p " _
            & "Left Join Item I on p.itemcd = I.itmcode " _
            & "where p.transno='' " _
            & "       and p.lnstatus='' " _
            & "       and p.brcode='" & SqlText(Session("brcode")) & "'" _
            & "       and p.usercd='" & SqlText(Session("usercd")) & "' " _
            & "       and ( " _
            & "                (ifnull(p.bomID,'0') = 0) " _
            & "                or " _
            & "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " _
            & "           ) " _
            & "Order by p.dtAdded desc "
        Else
            ' Saved rows take openQty from the table. uprice and totalPrice come back as MySQL
            ' FORMAT strings with two decimals and thousands separators, for example "1,234.50".
            ' The BOM subquery filters only by bomID and this transaction number.
            MySQL = "select p.serNo," _
               & "        p.itemcd," _
               & "        p.itemnm," _
               & "        p.qty," _
               & "        ifnull(p.openQty,0) as openQty," _
               & "        ifnull(p.uomCode,'') as uomCode," _
               & "        format(ifnull(p.unitprice,0),2) as uprice," _
               & "        format((ifnull(p.unitprice,0) * p.qty),2) as totalPrice, " _
               & "        i.manageItemBy," _
               & "        ifnull(p.bomID,'0') as bomID," _
               & "        ifnull(p.bomClass,'') as bomClass," _
               & "        format(ifnull((case ifnull(p.bomID,'0')" _
               & "            when 0 then (ifnull(p.unitPrice,0) * p.qty)" _
               & "            else (select sum((ifnull(unitPrice,0) * qty)) from apdownpaymentinvoicel where bomID=p.bomID and transno='" & SqlText(Session("transNo")) & "') " _
               & "       end),0),6)  as lineTotal " _
               & "From apdownpaymentinvoicel p " _
               & "Left Join Item I on p.itemcd = I.itmcode " _
               & "where p.transno='" & SqlText(Session("transNo")) & "' " _
               & "       and ( " _
               & "                (ifnull(p.bomID,'0') = 0) " _
               & "                or " _
               & "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " _
               & "           ) " _
               & "Order by p.dtAdded desc "
        End If
        dtb = base.GetSQLQuery(MySQL, Session("dbName"))
        gvList.DataSource = dtb
        gvList.DataBind()

        If Session("transNo") = "" Then
            ' Column 7 is shown only while editing unsaved lines. AddItemLink is hidden in both
            ' modes.
            gvList.Columns(7).Visible = True
            AddItemLink.Visible = False
        Else
            gvList.Columns(7).Visible = False
            AddItemLink.Visible = False
        End If
        'RawMaterial
        Dim dtb2 As DataTable = New DataTable()

        If Session("transNo") = "" Then
            ' The RM query's totalPrice is also a formatted string, which the summing loop below
            ' turns back into a number with CDbl.
            MySQL = "select p.serNo," _
       & "        p.itemcd," _
       & "        p.itemnm," _
       & "        p.qty," _
       & "        ifnull(p.openQty,0) as openQty," _
       & "        ifnull(p.UoMCode,'') as UoMCode," _
       & "        format(ifnull(p.unitPrice ,0),2) as uprice," _
       & "        format((ifnull(p.unitPrice ,0) * p.qty),2) as totalPrice, " _
       & "        ifnull(p.bomID,'0') as bomID," _
       & "        ifnull(p.bomClass,'') as bomClass " _
       & "From apdownpaymentinvoicel p " _
       & "Left Join Item I on p.itemcd = I.itmcode " _
       & "where p.transno=''" _
       & "        and p.lnstatus=''" _
       & "        and p.brcode='" & SqlText(Session("brcode")) & "'" _
       & "       and p.usercd='" & SqlText(Session("usercd")) & "' " _
       & "       and ( " _
       & "                (ifnull(p.bomID,'0') = 0) " _
       & "                or " _
       & "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " _
       & "           ) " _
       & "Order by p.dtAdded desc "
        Else
            MySQL = "select p.serNo," _
     & "        p.itemcd," _
     & "        p.itemnm," _
     & "        p.qty," _
     & "        ifnull(p.openQty,0) as openQty," _
     & "        ifnull(p.UoMCode,'') as UoMCode," _
     & "        format(ifnull(p.unitPrice ,0),2) as uprice," _
     & "        format((ifnull(p.unitPrice ,0) * p.qty),2) as totalPrice, " _
     & "        ifnull(p.bomID,'0') as bomID," _
     & "        ifnull(p.bomClass,'') as bomClass " _
     & "From apdownpaymentinvoicel p " _
     & "Left Join Item I on p.itemcd = I.itmcode " _
     & "where p.transno='" & SqlText(Session("transNo")) & "' " _
     & "       and ( " _
       & "                (ifnull(p.bomID,'0') = 0) " _
       & "                or " _
       & "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " _
       & "           ) " _
     & "Order by p.dtAdded desc "
        End If
        dtb2 = base.GetSQLQuery(MySQL, Session("dbName"))

        ' Sums totalPrice over the unbundled and RM rows. A BOM's FG row is left out of this
        ' query, so a bundle adds to the total only through its components. For example, an
        ' unbundled 1×100 plus RM rows 2×50 and 1×30 gives 230, later shown as 230.00.
        Dim ltf As Double = 0
        For Each DR In dtb2.Rows

            ltf = ltf + CDbl(DR("totalPrice"))
        Next
        txtTotalBeforeDiscount.Text = ltf

        ComputeTotalPaymentDue()
    End Sub

    ''' <summary>
    ''' Checks each of the four amount boxes. A numeric value is rewritten with two decimals and
    ''' grouping; a blank or non-numeric one becomes "0.00", so it counts as zero. Payment due is
    ''' total + freight + tax − discount. For example, 230 + 0 + 12.50 − 10 gives 232.50.
    ''' </summary>
    Sub ComputeTotalPaymentDue()


        If IsNumeric(txtTotalBeforeDiscount.Text) = True Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If
        If IsNumeric(txtDiscount.Text) = True Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If
        If IsNumeric(txtFreight.Text) = True Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If
        If IsNumeric(txtTax.Text) = True Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)
        Else
            txtTax.Text = "0.00"
        End If

        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)
    End Sub

    ''' <summary>
    ''' Reads the header whose transno equals the trimmed, MySQL-escaped transaction box. The left
    ''' join to vendor gives an empty supplier name when the vendor code has no match. Currency,
    ''' exchange rate and the down-payment columns fall back to defaults when null.
    ''' </summary>
    Sub ViewData()
        Dim base As New BasePage()
        Dim dtb As DataTable = New DataTable()
        Dim MySQL As String = ""

        MySQL = "select    transno," _
                & "    brcode," _
                & "    status," _
                & "    transDate," _
                & "    remarks," _
                & "    deliveryDate," _
                & "    documentDate," _
                & "    vendorcode," _
                & "    ifnull(v.vendorName,'') as supplier," _
                & "    ifnull(p.docType,'') as docType," _
                & "    ifnull(p.currencyCode,'PHP') as currencyCode," _
                & "    ifnull(p.exchangeRate,'1') as exchangeRate," _
                & "    p.paymentTerms," _
                & "    vendorRefNo," _
                & "    totalBeforeDiscount," _
                & "    discount," _
                & "    freight," _
                & "    tax," _
                & "    ifnull(wtaxamount,0) as wtaxamount," _
                & "    /*buyer,*/" _
                & "    totalPaymentDue," _
                & "    amountBalance," _
                & "    p.dtAdded," _
                & "    p.addedByuser," _
                & "    ifnull(dpm,0) as dpm," _
                & "    ifnull(downpayment,0) as downpayment," _
                & "    ifnull(withholdingTax,0) as withholdingTax " _
                & "From apdownpaymentinvoiceh p " _
                & "Left Join vendor V on p.vendorcode = V.code Where p.transno='" & Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        dtb = base.GetSQLQuery(MySQL, Session("dbName"))

        ' Only the first row is used (Exit For). If no row matches, every field keeps its earlier
        ' value.
        For Each DR In dtb.Rows

            lblStatus.Text = DR("status")
            txtTransDate.Text = Format(CDate(DR("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = DR("remarks")
            txtDeliveryDate.Text = Format(CDate(DR("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(DR("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = DR("vendorCode")
            txtCustomerName.Text = DR("supplier")
            ' The value must be one of the codes loaded by PopulatePayentTerms; a DropDownList
            ' rejects a SelectedValue that is not among its items.
            cboPaymentTerms.SelectedValue = DR("paymentTerms")
            txtCustomerRefNo.Text = DR("vendorRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(DR("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(DR("discount")), 2)
            txtFreight.Text = 0
            txtTax.Text = DR("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(DR("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(DR("amountBalance")), 2)
            ' The down-payment percent (dpm) is shown with two decimals, so a stored 100 appears
            ' as 100.00.
            txtDownPaymentPercent.Text = FormatNumber(CDbl(DR("dpm")), 2)
            txtWtaxAmount.Text = FormatNumber(CDbl(DR("wtaxamount")), 2)
            txtDownPayment.Text = FormatNumber(CDbl(DR("downpayment")), 2)
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the entry fields. The amount boxes become "0", which ComputeTotalPaymentDue later
    ''' shows as "0.00". SelectedIndex -1 clears the payment-term choice.
    ''' </summary>
    Sub ClearFields()


        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtQty.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""
        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        cboPaymentTerms.SelectedIndex = -1
        txtCustomerRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtRemarks.Text = ""
        txtBalance.Text = ""
        txtWtaxAmount.Text = ""

    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Converts any value to its string form, so Nothing becomes an empty string. It then escapes
    ''' quotes and special characters for use inside a MySQL string literal.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

End Class
