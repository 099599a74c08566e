#Region "Imports"

Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports BeldeTix.GlobalCls
Imports System.Web.UI
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource

#End Region

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

#Region "Button Functions"

    ''' <summary>
    ''' Builds the next draft number for the current branch. The query casts the last six characters
    ''' of each DraftNo to a number and takes the largest. If there are no rows, ifnull gives 0. The
    ''' result is that value plus one, padded to six digits. For example, a largest suffix of 41
    ''' gives "DRAFT-DEL-" &amp; brcode &amp; "-000042", and an empty table gives "-000001".
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
#Region "Variables"
        Dim dttable As New DataTable
        Dim SQL As String = ""
        Dim resNo As Long = 0
        Dim oBase As New BasePage
#End Region
        SQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM deliveryh where brcode='" & Session("brcode") & "'"

        dttable = oBase.GetSQLQuery(SQL, Session("dbName"))

        ' The aggregate returns a single row, so only the first row is read.
        For Each dr As Object In dttable.Rows
            resNo = dr("MaxTrans")
            Exit For
        Next

        Return "DRAFT-DEL-" & Session("brcode") & "-" & (resNo + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Adds or updates one item line from the edit popup. It first looks for a line with the same
    ''' item code, then inserts one if none exists, or otherwise updates only the price and
    ''' quantity. Finally it clears the popup, keeps the header in session and reloads the page.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Dim SQL As String = ""
        Dim oBase As New BasePage
        Dim dttable As New DataTable

        ' Trim turns a missing session value into "", so a delivery without a transaction number
        ' is matched through its unsaved lines: an empty transno plus this branch and user.
        If Trim(Session("transNo")) = "" Then
            SQL = "Select * from deliveryl where transno=''        and brcode='" & Session("brcode") & "' " &
                  "       and usercd='" & Session("usercd") & "' " &
                  "       and itemcd='" & SqlText(Trim(txtItemCode.Text)) & "' "
        Else
            SQL = "Select * from deliveryl where transno='" & Trim(Session("transNo")) & "'" &
                  "       and itemcd='" & SqlText(Trim(txtItemCode.Text)) & "' "
        End If
        dttable = oBase.GetSQLQuery(SQL, Session("dbName"))

        If dttable.Rows.Count = 0 Then
            ' A new line is written with an empty transno and lnstatus, which marks it as unsaved
            ' for this user. The serno column also gets the item code. CDbl throws if the price or
            ' quantity box is empty or not numeric.
            SQL = "Insert Into deliveryl (" &
                  " transno, " &
                  " brcode, " &
                  " usercd, " &
                  " serno, " &
                  " itemcd, " &
                  " itemnm, " &
                  " uomcode, " &
                  " unitprice, " &
                  " qty, " &
                  " lnstatus, " &
                  " wrhse, " &
                  " dtAdded " &
                  " ) Values ( " &
                  " '', " &
                  " '" & Session("brcode") & "', " &
                  " '" & Session("usercd") & "', " &
                  " '" & SqlText(Trim(txtItemCode.Text)) & "', " &
                  " '" & SqlText(Trim(txtItemCode.Text)) & "', " &
                  " '" & SqlText(Trim(txtDescription.Text)) & "', " &
                  " '" & SqlText(Trim(txtUoM.Text)) & "', " &
                  " '" & CDbl(txtPrice.Text) & "', " &
                  " '" & CDbl(txtQty.Text) & "', " &
                  " '', " &
                  " '" & Session("fgWarehouseCode") & "', " &
                  " now() " &
                  " ) "
            oBase.RunSQL(SQL, Session("dbName"))
        Else
            If Trim(Session("transNo")) = "" Then
                ' For an unsaved line, the update matches an empty transno, the item code and the
                ' user.
                SQL = "Update deliveryl Set " &
                  "   unitprice = '" & CDbl(txtPrice.Text) & "', " &
                  "   qty = '" & CDbl(txtQty.Text) & "' " &
                  " Where transno = ''        and itemcd = '" & SqlText(Trim(txtItemCode.Text)) & "'        and usercd = '" & Session("usercd") & "' "
            Else
                SQL = "Update deliveryl Set " &
                  "   unitprice = '" & CDbl(txtPrice.Text) & "', " &
                  "   qty = '" & CDbl(txtQty.Text) & "' " &
                  " Where transno = '" & Trim(Session("transNo")) & "'        and itemcd = '" & SqlText(Trim(txtItemCode.Text)) & "' "
            End If

            oBase.RunSQL(SQL, Session("dbName"))
        End If

        ' The popup fields are cleared before the reload, so the next add starts empty.
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""
        EnableDisableGvList(True)
        ' The redirect below reloads the page with a GET, and the header fields reach the reloaded
        ' page only through SaveSession.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Leaving a delivery whose status is not "Draft" calls RemoveUnSavedLine and clears the header
    ''' values in session. A draft keeps both.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("DeliveryListForm.aspx")
    End Sub

    ''' <summary>
    ''' The link's CommandArgument is read as "dellID;itemType;bomID". Fewer than three parts throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim SQL As String = ""
        Dim oBase As New BasePage
        Dim strResult() As String = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")

        Dim dellID As String = strResult(0)
        Dim ItemType As String = strResult(1)
        Dim bomID As String = strResult(2)

        ' VB compares the bomID text numerically, and because And does not short-circuit, a
        ' non-numeric bomID throws even when the type is not "FG". A finished good with bomID
        ' above 0 removes every line of its bill of materials, not just the clicked line.
        If ItemType = "FG" And bomID > 0 Then
            ' The serial lookup matches on bomID alone. Each matching line's serial records from
            ' the delivery module are deleted by item code and line id.
            Dim dtSerials As New DataTable
            SQL = "Select itemcd, dellID " &
                  "From deliveryl " &
                  "Where bomID = '" & Replace(Replace(Trim(bomID), "\", "\\"), "'", "''") & "' "
            dtSerials = oBase.GetSQLQuery(SQL, Session("dbName"))
            For Each drSer As Object In dtSerials.Rows
                SQL = "Delete From serialtrans " &
                          "Where itemcode='" & Replace(Trim(drSer("itemcd")), "'", "''") & "' " &
                          "      and fromModule='DEL' " &
                          "     and LID='" & drSer("dellID") & "'"
                oBase.RunSQL(SQL, Session("dbName"))
            Next

            ' The lines themselves are deleted only within the current transaction and user.
            SQL = "Delete From deliveryl Where bomID='" & Replace(Replace(Trim(bomID), "\", "\\"), "'", "''") & "' " &
                  "      and transno='" & Session("transNo") & "' " &
                  "     and usercd = '" & Session("usercd") & "' "
            oBase.RunSQL(SQL, Session("dbName"))
        Else
            ' Any other item removes the single line by its id, then its serial records for this
            ' transaction.
            SQL = "Delete From deliveryl Where dellID='" & Replace(Replace(Trim(dellID), "\", "\\"), "'", "''") & "' "
            oBase.RunSQL(SQL, Session("dbName"))

            SQL = "Delete From serialtrans Where LID='" & Replace(Replace(Trim(dellID), "\", "\\"), "'", "''") & "' " &
                  "      and fromModule='DEL' " &
                  "     and transno='" & Session("transNo") & "'"
            oBase.RunSQL(SQL, Session("dbName"))
        End If

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Loads a grid line into the edit popup. The argument is "itemcode;description;qty;price;uom",
    ''' and the description may itself contain ";". The last three parts are taken from the end, and
    ''' everything between the first and those is rejoined. For example, "A1;Bolt;M8;2;10.5;PC"
    ''' gives the description "Bolt;M8", a quantity of 2, a price of 10.5 and the unit of measure
    ''' "PC". With fewer than four parts the count goes negative and String.Join throws.
    ''' </summary>
    Protected Sub EditRecord(sender As Object, e As EventArgs)
        Dim SQL As String = ""
        Dim oBase As New BasePage
        Dim strResult() As String = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")

        txtItemCode.Text = strResult(0)
        txtDescription.Text = String.Join(";", strResult, 1, strResult.Length - 4)
        ' The quantity is shown with six decimals and the price with two.
        txtQty.Text = FormatNumber(CDbl(strResult(strResult.Length - 3)), 6)
        txtPrice.Text = FormatNumber(CDbl(strResult(strResult.Length - 2)), 2)
        txtUoM.Text = strResult(strResult.Length - 1)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "ShowEditPop", "ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' The message and heading are placed unchanged between single quotes in a client-side
    ''' AlertMessage call.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Puts the form into a fresh, unsaved delivery: it empties the transaction number and session
    ''' header, reloads the item list and dates the form today.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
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
        ' The button is looked up inside ActionPanel and may be absent, so it is checked before
        ' hiding.
        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        ' The status was just set to "New", so this branch always disables printing here.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnEdit.Visible = False
        ' The customer search link is shown for a new delivery. The edit handler below hides it.
        lnkSearchCustomer.Style("display") = "inline"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
        ' EditMode is stored as the string "True", not a Boolean.
        Session("EditMode") = "True"
    End Sub

    ''' <summary>
    ''' Unlocks an existing delivery for changes, keeping its status and transaction number. For a
    ''' draft, the cancel button is relabelled "Cancel Draft".
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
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
        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If
        btnEdit.Visible = False
        lnkSearchCustomer.Style("display") = "none"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
    End Sub

#End Region

#Region "Initialization & Saving Session"

    ''' <summary>
    ''' Blanks the header values kept between postbacks. The transaction number and the ship-to and
    ''' bill-to address keys are left as they are.
    ''' </summary>
    Public Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("CustomerCode") = ""
        Session("CustomerName") = ""
        Session("paymentTerms") = ""
        Session("CustomerRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("EnableEdit") = ""
        Session("shownBomID") = ""
        Session("shownRowIndex") = ""
        Session("docType") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
    End Sub

    ''' <summary>
    ''' Restores the header from session only when DeliveryDate holds a valid date. After
    ''' InitializeSession sets it to "", nothing is restored.
    ''' </summary>
    Public Sub GetSession()
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("CustomerCode")
            txtCustomerName.Text = Session("CustomerName")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtCustomerRefNo.Text = Session("CustomerRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            cbosalesPerson.SelectedValue = Session("salesPerson")
            txtRemarks.Text = Session("Remarks")
            cboDocType.SelectedValue = Session("docType")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            ' The address lists are refilled for the customer before their saved value is
            ' selected, because a DropDownList only accepts a SelectedValue among its items.
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = Session("shipToAddress")
            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = Session("billToAddress")

            ' Each text-type custom field is filled from its own "txtU_" & aliasID session key,
            ' and each list-type field is cleared. A missing control gives Nothing and then throws
            ' on assignment.
            Dim tableudf As New DataTable
            tableudf = CustomFields(g_TableName)
            For Each dr As Object In tableudf.Rows
                Dim strValvationType As Object = dr("validationType")

                If strValvationType = "N" Then
                    Dim uTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    uTextBox.Text = Session("txtU_" & dr("aliasID"))
                ElseIf strValvationType = "V" Then
                    Dim uTextBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    uTextBox.Text = ""
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the header fields into session under the same keys GetSession reads. Text boxes are
    ''' trimmed, except the exchange rate.
    ''' </summary>
    Public Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("salesPerson") = cbosalesPerson.SelectedValue
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("shipToAddress") = cboShipTo.SelectedValue
        Session("billToAddress") = cboBillTo.SelectedValue
    End Sub

    ''' <summary>
    ''' Page method for client script. EnableSession gives it the same session, so the header can be
    ''' kept without a postback. It stores only these eleven values, not the doc type, currency,
    ''' exchange rate or addresses, and always returns "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal DeliveryDate As String, ByVal DocumentDate As String, ByVal CustomerCode As String, ByVal CustomerName As String, ByVal paymentTerms As String, ByVal CustomerRefNo As String, ByVal Discount As String, ByVal Freight As String, ByVal Tax As String, ByVal salesPerson As String, ByVal Remarks As String) As String
        System.Web.HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        System.Web.HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        System.Web.HttpContext.Current.Session("CustomerCode") = Trim(CustomerCode)
        System.Web.HttpContext.Current.Session("CustomerName") = Trim(CustomerName)
        System.Web.HttpContext.Current.Session("paymentTerms") = Trim(paymentTerms)
        System.Web.HttpContext.Current.Session("CustomerRefNo") = Trim(CustomerRefNo)
        System.Web.HttpContext.Current.Session("Discount") = Trim(Discount)
        System.Web.HttpContext.Current.Session("Freight") = Trim(Freight)
        System.Web.HttpContext.Current.Session("Tax") = Trim(Tax)
        System.Web.HttpContext.Current.Session("salesPerson") = Trim(salesPerson)
        System.Web.HttpContext.Current.Session("Remarks") = Trim(Remarks)
        Return ("Saved")
    End Function

#End Region

    ''' <summary>
    ''' Lists up to 20 customers whose name or code contains the search text, ordered by name. A
    ''' customer without a currency shows "PHP".
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim SQL As String = ""

        ' A backslash becomes four because the pattern is unescaped twice: the MySQL string
        ' literal turns \\\\ into \\, and LIKE then reads \\ as one literal backslash.
        SQL = "select customerName as customerName, " &
"       code, " &
"       ifnull(paymentTerms,'') as paymentTerms, " &
"       ifnull(currencyCode,'PHP') as currencyCode " &
"From customer  " &
"where customerName like '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' OR `code` LIKE '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' " &
"Order by customerName LIMIT 20"

        dt = oBase.GetSQLQuery(SQL, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()
        ' The popup is opened after binding, so it shows the new results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

End Class
