Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

#Region "NavigationButtons"
    ''' <summary>
    ''' For any status other than Draft, RemoveUnSavedLine runs and InitializeSession blanks the
    ''' header values held in session before leaving; a Draft form keeps both.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If

        Response.Redirect("GoodsReturnListForm.aspx")
    End Sub
#End Region

#Region "GridLines"
    ''' <summary>
    ''' The delete link's CommandArgument carries the line id, and the delete also matches the
    ''' session's transaction number and user, so only that user's line in the current document is
    ''' removed.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim sSQLCmd As String = ""
        Dim oData As New BasePage
        Dim sValue As String = (TryCast(sender, LinkButton)).CommandArgument
        ' Values are escaped for a MySQL string literal by doubling backslashes and single quotes,
        ' so ab'c\d is sent as ab''c\\d.
        sSQLCmd = "Delete From goodsreturnl Where grlid='" & Replace(Replace(Trim(sValue), "\", "\\"), "'", "''") & "' " &
                  "      and transno='" & Replace(Replace(CStr(Session("transNo")), "\", "\\"), "'", "''") & "'" &
                  "      and usercd = '" & Replace(Replace(CStr(Session("usercd")), "\", "\\"), "'", "''") & "' "

        oData.RunSQL(sSQLCmd, Session("dbName"))

        ' Serial/batch rows recorded for the same line under the GRT module are removed too, so no
        ' serial rows are left pointing at the deleted line.
        sSQLCmd = "Delete From serialtrans Where LID='" & Replace(Replace(Trim(sValue), "\", "\\"), "'", "''") & "' " &
                  "      and fromModule='GRT'" &
                  "      and transno='" & Replace(Replace(CStr(Session("transNo")), "\", "\\"), "'", "''") & "'" &
                  "      and addedByUser = '" & Replace(Replace(CStr(Session("usercd")), "\", "\\"), "'", "''") & "' "

        oData.RunSQL(sSQLCmd, Session("dbName"))

        ' Header fields typed on the page are copied to session first, because the redirect below
        ' reloads the page and they are restored from session.
        SaveSession()

        ' Redirecting to the same URL turns the postback into a fresh GET, so a browser refresh
        ' does not repeat the delete.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
#End Region

#Region "MessageBox"
    ''' <summary>
    ''' The message sits inside a single-quoted JavaScript call, so its single quotes are removed
    ''' (Don't shows as Dont). The heading goes in unchanged, and every heading passed to it here is
    ''' quote-free.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & Replace(message, "'", "") & "');", True)

    End Sub
#End Region

#Region "FormButtons"

    ''' <summary>
    ''' Clearing transNo switches line queries to the draft rows stored with an empty transno. The
    ''' session header is then blanked, and the form is filled with today's dates and the next GRET
    ''' number, which is only displayed and not written.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()

        PopulateItems()

        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = False

        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnAddNew.Visible = False
        lnkSearchCustomer.Style("display") = "inline"
    End Sub

#End Region

#Region "Sessions"
    ''' <summary>
    ''' Blanks every header value kept in session, but transNo and the line rows are untouched, so
    ''' starting a fresh document also needs transNo reset, as btnAddNew_Click does.
    ''' </summary>
    Public Sub InitializeSession()
        '####Details1Tab

        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("VendorCode") = ""
        Session("VendorName") = ""
        Session("VendorContact") = ""
        Session("VendorRefNo") = ""
        Session("paymentTerms") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("paymentTerms") = ""
        Session("Buyer") = ""
        Session("Remarks") = ""

        Session("GRPOReference") = ""
        Session("PurchaseOrderReference") = ""
        Session("PurchaseRequisition") = ""
        Session("ReceivingSlip") = ""

    End Sub

    ''' <summary>
    ''' A stored DeliveryDate marks that header values were saved; if it is Nothing, the controls
    ''' keep their current contents. The VendorContact key drives cboDocType, and both list
    ''' selections need a matching item in their drop-down.
    ''' </summary>
    Public Sub GetSession()
        If Not IsNothing(Session("DeliveryDate")) Then
            '####Details1Tab
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtVendorCode.Text = Session("VendorCode")
            txtVendorName.Text = Session("VendorName")
            cboDocType.SelectedValue = Session("VendorContact")
            txtVendorRefNo.Text = Session("VendorRefNo")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")

            txtBuyer.Text = Session("Buyer")
            txtRemarks.Text = Session("Remarks")
            txtGRPOReference.Text = Session("GRPOReference")
            txtPurchaseOrderReference.Text = Session("PurchaseOrderReference")
            txtPurchaseRequisition.Text = Session("PurchaseRequisition")
            txtReceivingSlip.Text = Session("ReceivingSlip")

        End If
    End Sub

    ''' <summary>
    ''' Counterpart of GetSession, called before each redirect so the header survives the reload.
    ''' Most text is trimmed, but Buyer and the four reference fields are stored as typed.
    ''' </summary>
    Public Sub SaveSession()
        '####Details1Tab
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("VendorCode") = Trim(txtVendorCode.Text)
        Session("VendorName") = Trim(txtVendorName.Text)
        Session("VendorContact") = cboDocType.SelectedValue
        Session("VendorRefNo") = Trim(txtVendorRefNo.Text)
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)

        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("Buyer") = txtBuyer.Text
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("GRPOReference") = txtGRPOReference.Text
        Session("PurchaseOrderReference") = txtPurchaseOrderReference.Text
        Session("PurchaseRequisition") = txtPurchaseRequisition.Text
        Session("ReceivingSlip") = txtReceivingSlip.Text

    End Sub

    ''' <summary>
    ''' Page method for client script, with EnableSession giving it the page's session. It sets only
    ''' the eleven keys passed in, leaves payment terms and the reference fields as they were, and
    ''' always returns "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(DeliveryDate As String, DocumentDate As String, VendorCode As String, VendorName As String, VendorContact As String, VendorRefNo As String, Discount As String, Freight As String, Tax As String, Buyer As String, Remarks As String) As String
        '####Details1Tab
        HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        HttpContext.Current.Session("VendorCode") = Trim(VendorCode)
        HttpContext.Current.Session("VendorName") = Trim(VendorName)
        HttpContext.Current.Session("VendorContact") = Trim(VendorContact)
        HttpContext.Current.Session("VendorRefNo") = Trim(VendorRefNo)
        HttpContext.Current.Session("Discount") = Trim(Discount)
        HttpContext.Current.Session("Freight") = Trim(Freight)
        HttpContext.Current.Session("Tax") = Trim(Tax)

        HttpContext.Current.Session("Buyer") = Trim(Buyer)
        HttpContext.Current.Session("Remarks") = Trim(Remarks)

        Return "Saved"

    End Function
#End Region

#Region "SearchCustomer"
    ''' <summary>
    ''' Matches the text anywhere in the vendor name or code and binds the results. The popup is
    ''' reopened by script because the postback re-renders the page. An empty box becomes '%%' and
    ''' lists every vendor.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim oData As New BasePage

        Dim sSQLCmd As String = ""
        ' LIKE needs backslashes escaped twice, once for the literal and once for the pattern:
        ' input a\b is sent as a\\\\b, read as the pattern a\\b, and matches the text a\b.
        Dim sSearch As String = Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''")

        sSQLCmd = "select vendorname as customerName, " & _
        "       code, " & _
        "       ifnull(paymentTerms,'') as paymentTerms " & _
        "From vendor " & _
        " where vendorname like '%" & sSearch & "%' OR `code` LIKE '%" & sSearch & "%' " & _
        "Order by vendorname "

        dt = oData.GetSQLQuery(sSQLCmd, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Cells are read by position (0 code, 1 name, 2 payment terms), so the grid's columns must
    ''' keep that order. Code and name are HTML-decoded because bound cell text is encoded, which
    ''' turns &amp;amp; back into &amp;.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim sCustomerCode As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim sCustomerName As String = gvCustomerList.SelectedRow.Cells(1).Text
        Dim sPaymentTerms As String = gvCustomerList.SelectedRow.Cells(2).Text

        txtVendorCode.Text = HttpUtility.HtmlDecode(sCustomerCode)
        txtVendorName.Text = HttpUtility.HtmlDecode(sCustomerName)

        cboPaymentTerms.SelectedValue = sPaymentTerms
        PopulateDates(sPaymentTerms)

        ' Copy From is enabled here only when a vendor code was picked, since SearchOpenTrans
        ' filters on txtVendorCode.
        If Trim(sCustomerCode) <> "" Then
            btnCopyFrom.Enabled = True
        Else
            btnCopyFrom.Enabled = False
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Any of the three date boxes without a valid date is first set to today, so the rule below
    ''' always has a date to copy.
    ''' </summary>
    Sub PopulateDates(ByVal sPaymentTerms)

        Dim dt As New DataTable
        Dim oData As New BasePage

        Dim sSQLCmd As String = ""

        If IsDate(txtDeliveryDate.Text) = False Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If IsDate(txtTransDate.Text) = False Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If


        If IsDate(txtDocumentDate.Text) = False Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        sSQLCmd = "select DueDateBasedOn, " & _
        "       StartMonths, " & _
        "       StartDays " & _
        "From paymentterms i where paymentTypeCode = '" & Replace(Replace(Trim(sPaymentTerms), "\", "\\"), "'", "''") & "' "

        dt = oData.GetSQLQuery(sSQLCmd, Session("dbName"))

        ' Only the first term row is read; no row, or a DueDateBasedOn value other than these
        ' three, leaves the delivery date as it is. Example: a Posting Date term copies
        ' txtTransDate into txtDeliveryDate.
        For Each row In dt.Rows 'SINGLE ROW
            Select Case row("DueDateBasedOn")
                Case "Document Date"
                    txtDeliveryDate.Text = txtDocumentDate.Text
                Case "Posting Date"
                    txtDeliveryDate.Text = txtTransDate.Text
                Case "System Date"
                    txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
            End Select
            Exit For
        Next
    End Sub
#End Region


#Region "Search & CopyFrom"
    ''' <summary>
    ''' Same as Copy From: refreshes the grid with the typed filter and reopens the popup.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Lists the selected vendor's open grpoh headers whose number contains mTransNo, newest first.
    ''' The vendor name is added as a constant column rather than read from grpoh.
    ''' </summary>
    Public Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim oData As New BasePage
        Dim dt As New DataTable

        Dim sSQLCmd As String = ""

        sSQLCmd = "select transNo, " & _
                  "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                  "       '" & Replace(Replace(txtVendorName.Text, "\", "\\"), "'", "''") & "' as customerName " & _
                  "From grpoh " & _
                  " where vendorCode = '" & Replace(Replace(txtVendorCode.Text, "\", "\\"), "'", "''") & "'" & _
                  "    and `status` = 'Open'" & _
                  "    and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' Order by grpoh.transDate desc, transNo desc"
        dt = oData.GetSQLQuery(sSQLCmd, Session("dbName"))
        gvCopyFrom.DataSource = dt
        gvCopyFrom.DataBind()
    End Sub
#End Region

End Class
