Imports QCore.Base
Imports VB = Microsoft.VisualBasic
Imports QLib = QCore.Lib
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json
Partial Class ARCreditMemoForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds the next draft number from the last six characters of DraftNo, read as unsigned,
    ''' across every arcreditmemoh row regardless of branch. With a highest value of 41, the result
    ''' is "DRAFT-ARCM-000042". An empty table gives IFNULL 0, so the result is "DRAFT-ARCM-000001".
    ''' </summary>
    Function GenerateNewDraftNo() As String
        Dim mTable As New DataTable
        Dim mQuery As String = String.Empty
        Dim mMaxTrans As Long = 0

        Dim sqlData As New BasePage

        mQuery = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM arcreditmemoh"

        mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))

        ' Only the first row is read. If no row comes back, mMaxTrans stays 0.
        For Each mRow In mTable.Rows
            mMaxTrans = CLng(mRow("MaxTrans"))
            Exit For
        Next

        ' PadLeft only pads to six digits and never truncates. A count past 999999 therefore gives
        ' a seven-digit suffix.
        Dim mGeneratedTransNo As String = "DRAFT-ARCM-" & (mMaxTrans + 1).ToString.PadLeft(6, "0")

        Return mGeneratedTransNo
    End Function

    ''' <summary>
    ''' Uses the same numbering as GenerateNewDraftNo, but counts only Downpayment rows of the
    ''' current branch in Session("brcode"). With branch "01" and a highest value of 9, the result
    ''' is "APDP-01-000010".
    ''' </summary>
    Function GenerateDPTransNo() As String
        Dim mTable As New DataTable
        Dim mQuery As String = String.Empty
        Dim mMaxTrans As Long = 0

        Dim sqlData As New BasePage

        mQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM arcreditmemoh " & _
                 "where brcode='" & Session("brcode") & "' " & _
                 "   and invType ='Downpayment' "

        mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))

        For Each mRow In mTable.Rows
            mMaxTrans = CLng(mRow("MaxTrans"))
            Exit For
        Next

        Dim mGeneratedTransNo As String = "APDP-" & Session("brcode") & "-" & (mMaxTrans + 1).ToString.PadLeft(6, "0")

        Return mGeneratedTransNo
    End Function

    ''' <summary>
    ''' Numbers outgoing payments per branch from outgoingpaymenth's transNo. With branch "01" and
    ''' no rows, the result is "OutPay-01-000001".
    ''' </summary>
    Function GenerateOutgoingPaymentTransNo() As String
        Dim mTable As New DataTable
        Dim mQuery As String = String.Empty
        Dim mMaxTrans As Long = 0

        Dim sqlData As New BasePage

        mQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM outgoingpaymenth " & _
                 "where brcode='" & Session("brcode") & "' "

        mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))

        For Each mRow In mTable.Rows
            mMaxTrans = CLng(mRow("MaxTrans"))
            Exit For
        Next

        Dim mGeneratedTransNo As String = "OutPay-" & Session("brcode") & "-" & (mMaxTrans + 1).ToString.PadLeft(6, "0")

        Return mGeneratedTransNo
    End Function

    ''' <summary>
    ''' For any status other than Draft, RemoveUnSavedLine runs first. InitializeSession then blanks
    ''' the header values kept in Session, so GetSession will not restore them later. A draft leaves
    ''' both untouched before the redirect to the list page.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("ARCreditMemoListForm.aspx")
    End Sub

    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mTable As DataTable
        Dim mQuery As String = String.Empty

        Dim sqlData As New BasePage

        ' The link's CommandArgument must hold at least three parts in the form
        ' "lineID;itemType;bomID". Otherwise indexing mItemArgs throws.
        Dim mArgs As String = CType(sender, LinkButton).CommandArgument.ToString

        Dim mItemArgs = mArgs.Split(";")

        Dim mLID As String = mItemArgs(0)
        Dim mItemType As String = mItemArgs(1)
        Dim mBomID As String = mItemArgs(2)

        ' VB's And does not short-circuit, so CDbl(mBomID) runs for every item type. The third
        ' part must always be numeric.
        If mItemType = "FG" And CDbl(mBomID) > 0 Then
            mTable = New DataTable
            ' For a finished good with a BOM, the serial records are removed for each line
            ' carrying that bomID. All those lines are then deleted together.
            mQuery = "Select itemcd, invlID From arcreditmemol Where bomID = '" & SqlText(Trim(mBomID)) & "' "
            mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))

            ' The serial rows are deleted before the lines themselves, because the loop needs each
            ' line's itemcd and invlID from the lines still in the table.
            For Each mRow In mTable.Rows
                mQuery = "Delete From serialtrans Where itemcode='" & SqlText(Trim(mRow("itemcd"))) & "' " & _
                         "       and fromModule='ARCM' " & _
                         "     and LID='" & SqlText(mRow("invlID").ToString) & "'"
                sqlData.RunSQL(mQuery, Session("dbName"))
            Next

            ' The transno and usercd filters limit the delete to the current user's lines on the
            ' memo held in Session("transNo").
            mQuery = "Delete From arcreditmemol Where bomID='" & SqlText(Trim(mBomID)) & "' " & _
                 "      and transno='" & Session("transNo") & "'" & _
                 "      and usercd = '" & Session("usercd") & "' "
            sqlData.RunSQL(mQuery, Session("dbName"))
        Else
            ' Any other line is deleted by its own invlID, and its serial rows by the same ID.
            mQuery = "Delete From arcreditmemol Where invlID='" & SqlText(Trim(mLID)) & "' " & _
                 "      and transno='" & Session("transNo") & "'" & _
                 "      and usercd = '" & Session("usercd") & "' "
            sqlData.RunSQL(mQuery, Session("dbName"))

            mQuery = "Delete From serialtrans Where fromModule='ARCM' " & _
                     "     and LID='" & SqlText(mLID) & "'"
            sqlData.RunSQL(mQuery, Session("dbName"))
        End If
        ' SaveSession stores the header values typed so far, so GetSession can put them back after
        ' the redirect reloads this same URL.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Backslashes are doubled before quotes are doubled. For example, O'Brien\ becomes O''Brien\\.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function
#End If

    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ' Calls the client function AlertMessage with the message and heading as single-quoted
        ' arguments. The fixed key "Alert" means a second registration in the same request is
        ' ignored.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" + message + "', '" + messageHeading + "');", True)
    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        ' Blanking Session("transNo") and the header session values first means GetSession finds
        ' no date and restores nothing.
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ' ClearFields blanks all three dates. They are therefore filled with today's date only
        ' after it runs.
        ClearFields()
        EnableFields(True)

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

        ' GenerateNewTransNo supplies the number shown for the new memo.
        txtTransNo.Text = GenerateNewTransNo()

        lblStatus.Text = "New"
        Dim AddNewBtn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(AddNewBtn) Then
            AddNewBtn.Visible = False
        End If

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True

        ' The status was just set to "New", so this test always takes the Else branch and printing
        ' is disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnCopyFromReturn.Enabled = False
        btnEdit.Visible = False
        ' Only a new memo shows the customer search link. Edit mode hides it, so an existing memo
        ' keeps its customer.
        lnkSearchCustomer.Style("display") = "inline"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)

        ' EditMode is stored as the string "True", not as a Boolean.
        Session("EditMode") = "True"
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"

        EnableFields(True)

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True

        ' Only a draft relabels the button to "Cancel Draft". Other statuses keep whatever text
        ' the button already has.
        If lblStatus.Text = "Draft" Then
            btnCancel.Text = "Cancel Draft"
        End If
        btnCancel.Visible = True

        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnCopyFromReturn.Enabled = False
        Dim AddNewBtn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(AddNewBtn) Then
            AddNewBtn.Visible = False
        End If
        btnEdit.Visible = False
        lnkSearchCustomer.Style("display") = "none"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Blanking DeliveryDate is what stops GetSession from restoring anything. salesPerson and
    ''' EnableEdit are cleared here, but SaveSession never writes them.
    ''' </summary>
    Public Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("CustomerCode") = ""
        Session("CustomerName") = ""
        Session("paymentTerms") = ""
        Session("CustomerRefNo") = ""
        Session("docType") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("EnableEdit") = ""

        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("warehouseCode") = ""
        Session("custrefNo") = ""
    End Sub

    Public Sub GetSession()
        ' A valid delivery date in Session acts as the sign that SaveSession ran, so all other
        ' values are restored only together with it.
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("CustomerCode")
            txtCustomerName.Text = Session("CustomerName")
            ' Each dropdown value read from Session must exist in that list, or setting
            ' SelectedValue throws.
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtCustomerRefNo.Text = Session("CustomerRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            cboDocType.SelectedValue = Session("docType")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("warehouseCode")
            ' The reference number is assigned twice, and the custrefNo value wins. SaveSession
            ' fills both keys from the same textbox.
            txtCustomerRefNo.Text = Session("custrefNo")
        End If
    End Sub

    Public Sub SaveSession()
        ' Text fields are trimmed before saving, but exchangeRate and custrefNo are stored as
        ' typed.
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("custrefNo") = txtCustomerRefNo.Text
    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim mTable As New DataTable
        Dim mQuery As String = String.Empty

        Dim sqlData As New BasePage

        ' Each backslash becomes four because two levels halve it. The MySQL string literal leaves
        ' two, and LIKE then reads those as one literal backslash. The % and _ characters in the
        ' text still act as wildcards, and an empty search lists every customer.
        Dim mSearch As String = Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''")

        mQuery = "SELECT customerName AS customerName, " & _
                 "       code, " & _
                 "       IFNULL(paymentTerms, '') AS paymentTerms, " & _
                 "       IFNULL(currencyCode, '') AS currencyCode " & _
                 "FROM customer " & _
                 " WHERE customerName LIKE '%" & mSearch & "%' " & _
                 "OR `code` LIKE '%" & mSearch & "%' " & _
                 "ORDER BY customerName "

        mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))
        gvCustomerList.DataSource = mTable
        gvCustomerList.DataBind()

        ' The popup is opened from the client only after the grid is rebound, so it shows the new
        ' results.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' Cells 0 to 3 must be code, name, payment terms and currency, in that order. Grid cell
        ' text is HTML-encoded, so it is decoded before use.
        Dim mCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim mName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim mPaymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim mCurCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()

        txtCustomerCode.Text = mCode
        txtCustomerName.Text = HttpUtility.HtmlDecode(mName)
        cboPaymentTerms.SelectedValue = mPaymentTerms
        cboCurrency.SelectedValue = mCurCode

        ' Both branches reset the rate to 1. Only a non-PHP currency on a form in edit mode, where
        ' the Post button is visible, lets the user change it.
        If mCurCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ' The due date is recalculated from the new customer's payment terms.
        PopulateDates(mPaymentTerms)

        ' Copy-from is allowed only when a customer is chosen and no lines have been added yet.
        If Trim(mCode) <> "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
                btnCopyFromReturn.Enabled = False
            Else
                btnCopyFrom.Enabled = True
                btnCopyFromReturn.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
            btnCopyFromReturn.Enabled = False
        End If

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Computes the due date shown in txtDeliveryDate from the payment term's base date plus
    ''' StartMonths, then StartDays.
    ''' </summary>
    Sub PopulateDates(sPaymentTerms)
        Dim mTable As New DataTable
        Dim sqlData As New BasePage
        Dim mQuery As String = ""

        ' Any blank or invalid date is set to today first, so the CDate calls below cannot fail on
        ' these boxes.
        If Not IsDate(txtDeliveryDate.Text) Then txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        If Not IsDate(txtTransDate.Text) Then txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        If Not IsDate(txtDocumentDate.Text) Then txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

        mQuery = "select DueDateBasedOn, " & _
                 "       StartMonths, " & _
                 "       StartDays " & _
                 "From paymentterms i" & _
                 " where paymentTypeCode = '" & SqlText(Trim(sPaymentTerms)) & "' "

        mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))
        ' Only the first matching term is used. If there is no match, or the base is not one of
        ' the three cases, the delivery date is left as it is.
        For Each mRow In mTable.Rows
            Select Case mRow("DueDateBasedOn")
                Case "Document Date"
                    ' Months are added first, and days are then added to that result. A base on
                    ' the 10th with 1 month and 5 days gives the 15th of the next month. When both
                    ' values are 0, the date stays unchanged.
                    If CDbl(mRow("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(mRow("StartMonths")), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(mRow("StartDays")) > 0 Then
                        ' When StartMonths is zero, the days count from the base date itself, not
                        ' from the current delivery date.
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(mRow("StartDays")), If(CDbl(mRow("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If
                Case "Posting Date"
                    If CDbl(mRow("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(mRow("StartMonths")), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(mRow("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(mRow("StartDays")), If(CDbl(mRow("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If
                Case "System Date"
                    If CDbl(mRow("StartMonths")) > 0 Then
                        ' System Date counts from the current server time, not from any date on
                        ' the form.
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(mRow("StartMonths")), Now), "MM/dd/yyyy")
                    End If
                    If CDbl(mRow("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(mRow("StartDays")), If(CDbl(mRow("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                    End If
            End Select
            Exit For
        Next
    End Sub

    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        ' Lists the open invoices whose number contains the search text and reopens the copy-from
        ' popup.
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        ' Uses the same search as the search button, with whatever text is already in the find
        ' box.
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFromReturn_Click(sender As Object, e As EventArgs) Handles btnCopyFromReturn.Click
        ' Searches open returns instead of invoices and opens the separate return popup.
        SearchOpenReturnTrans(Trim(txtFindTransNoReturn.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFromReturn();", True)
    End Sub

    Sub SearchOpenTrans(mTransNo As String)
        Dim mTable As New DataTable
        Dim sqlData As New BasePage
        Dim mQuery As String = ""

        ' Lists Open invoices for the customer code in the form. The customer name is echoed from
        ' the textbox as a constant column, not joined. Results run newest date first, then by
        ' transNo descending.
        mQuery = "select transNo, " & _
                 "       ifnull(customerRefNo, '') as refno, " & _
                 "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                 "       '" & SqlText(txtCustomerName.Text) & "' as customername " & _
                 "From invoiceh " & _
                 " where customercode = '" & SqlText(txtCustomerCode.Text) & "' " & _
                 "   and `status` = 'Open' " & _
                 "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' " & _
                 "Order by invoiceh.transDate desc, transNo desc"

        mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))
        gvCopyFrom.DataSource = mTable
        gvCopyFrom.DataBind()
    End Sub

    Sub SearchOpenReturnTrans(mTransNo As String)
        Dim mTable As New DataTable
        Dim sqlData As New BasePage
        Dim mQuery As String = ""

        ' Mirrors SearchOpenTrans against returnh, binding the results to the return copy-from
        ' grid.
        mQuery = "select transNo, " & _
                 "       ifnull(customerRefNo, '') as refno, " & _
                 "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                 "       '" & SqlText(txtCustomerName.Text) & "' as customername " & _
                 "From returnh " & _
                 " where customercode = '" & SqlText(txtCustomerCode.Text) & "' " & _
                 "   and `status` = 'Open' " & _
                 "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' " & _
                 "Order by returnh.transDate desc, transNo desc"

        mTable = sqlData.GetSQLQuery(mQuery, Session("dbName"))
        gvCopyFromReturn.DataSource = mTable
        gvCopyFromReturn.DataBind()
    End Sub
End Class
