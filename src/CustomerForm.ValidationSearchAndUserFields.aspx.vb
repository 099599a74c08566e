' Validates and maintains a customer record on a web form. It checks mandatory inputs and
' highlights the controls that fail, soft-deletes customers, runs lookup searches for
' consolidating business partners, GL accounts and cities, and builds user-defined field controls
' at runtime. Database work goes through a new BasePage instance's GetSQLQuery or RunSQL, using
' the session's "dbName", and literal values pass through SqlText before being spliced into SQL
' text. Session entries carry state across postbacks and pages: "code" names the current customer
' for delete and for the contact and address pages, and the "BPGroup1" to "BPGroup8" flags pick
' which control receives a search result. Search buttons bind a grid and then call client script
' to show a popup, and the selection handler for customers hides it again.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Script.Services
Imports AjaxControlToolkit


Partial Class CustomerForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value can sit inside a single-quoted SQL
    ''' literal; for example O'Hara\ becomes O''Hara\\.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Checks every mandatory input rather than stopping at the first failure. Failing controls are
    ''' painted red on white and passing ones reset to white on black, which clears highlighting
    ''' left from an earlier attempt. Messages accumulate with &lt;br&gt; separators so all failures
    ''' appear in one popup. Returns False on any failure or on a duplicate code.
    ''' </summary>
    Function ValidateFields() As Boolean
        Dim strMsg As String = ""
        'Code
        If Trim(txtCode.Text) = "" Then
            txtCode.BackColor = Drawing.Color.Red
            txtCode.ForeColor = Drawing.Color.White
            strMsg += "Invalid Customer Code.<br>"
        Else

            txtCode.BackColor = Drawing.Color.White
            txtCode.ForeColor = Drawing.Color.Black

        End If
        'Name
        If Trim(txtName.Text) = "" Then

            ' A blank full name is accepted when any name part is filled: the parts are uppercased
            ' and joined with single spaces. A blank middle name therefore leaves a double space,
            ' e.g. first "ANA", middle "", last "LIM" gives "ANA  LIM".
            If Trim(txtFirstName.Text) <> "" Or Trim(txtMiddleName.Text) <> "" Or Trim(txtLastName.Text) <> "" Then

                txtFirstName.Text = txtFirstName.Text.ToUpper
                txtMiddleName.Text = txtMiddleName.Text.ToUpper
                txtLastName.Text = txtLastName.Text.ToUpper
                txtName.Text = Trim(txtFirstName.Text) & " " & Trim(txtMiddleName.Text) & " " & Trim(txtLastName.Text)
                txtName.BackColor = Drawing.Color.White
                txtName.ForeColor = Drawing.Color.Black
            Else

                txtName.BackColor = Drawing.Color.Red
                txtName.ForeColor = Drawing.Color.White
                strMsg += "Please enter customer name.<br>"
            End If
        Else
            txtName.BackColor = Drawing.Color.White
            txtName.ForeColor = Drawing.Color.Black
        End If
        'Credit Limit
        If IsNumeric(txtCreditLimit.Text) = False Then
            txtCreditLimit.BackColor = Drawing.Color.Red
            txtCreditLimit.ForeColor = Drawing.Color.White
            strMsg += "Please enter a valid numeric value for Credit Limit.<br>"
        Else
            txtCreditLimit.BackColor = Drawing.Color.White
            txtCreditLimit.ForeColor = Drawing.Color.Black
        End If
        'Commitment
        If IsNumeric(txtCommitment.Text) = False Then
            txtCommitment.BackColor = Drawing.Color.Red
            txtCommitment.ForeColor = Drawing.Color.White
            strMsg += "Please enter a valid numeric value for Commitment Limit.<br>"
        Else
            txtCommitment.BackColor = Drawing.Color.White
            txtCommitment.ForeColor = Drawing.Color.Black
        End If
        'Price List
        If cboPriceList.SelectedIndex = 0 Then
            cboPriceList.BackColor = Drawing.Color.Red
            cboPriceList.ForeColor = Drawing.Color.White
            strMsg += "Price List is a mandatory field.<br>"
        Else
            cboPriceList.BackColor = Drawing.Color.White
            cboPriceList.ForeColor = Drawing.Color.Black
        End If
        'Sales Person
        If cboSalesPerson.SelectedIndex = 0 Then
            cboSalesPerson.BackColor = Drawing.Color.Red
            cboSalesPerson.ForeColor = Drawing.Color.White
            strMsg += "Sales Person is a mandatory field.<br>"
        Else
            cboSalesPerson.BackColor = Drawing.Color.White
            cboSalesPerson.ForeColor = Drawing.Color.Black
        End If
        'Currency
        If cboCurrency.SelectedIndex = 0 Then
            cboCurrency.BackColor = Drawing.Color.Red
            cboCurrency.ForeColor = Drawing.Color.White
            strMsg += "Currency is a mandatory field.<br>"
        Else
            cboCurrency.BackColor = Drawing.Color.White
            cboCurrency.ForeColor = Drawing.Color.Black
        End If
        'Tax Group Code
        If cboTaxGroupCode.SelectedIndex = 0 Then
            cboTaxGroupCode.BackColor = Drawing.Color.Red
            cboTaxGroupCode.ForeColor = Drawing.Color.White
            strMsg += "Tax Code is a mandatory field.<br>"
        Else
            cboTaxGroupCode.BackColor = Drawing.Color.White
            cboTaxGroupCode.ForeColor = Drawing.Color.Black
        End If
        'Payment Terms
        If cboPaymentTerms.SelectedIndex = 0 Then
            cboPaymentTerms.BackColor = Drawing.Color.Red
            cboPaymentTerms.ForeColor = Drawing.Color.White
            strMsg += "Payment Terms is a mandatory field.<br>"
        Else
            cboPaymentTerms.BackColor = Drawing.Color.White
            cboPaymentTerms.ForeColor = Drawing.Color.Black
        End If
        'Contact Number
        If txtMobileNo.Text = "" Then
            txtMobileNo.BackColor = Drawing.Color.Red
            txtMobileNo.ForeColor = Drawing.Color.White
            strMsg += "Contact Number is a mandatory field.<br>"
        Else
            txtMobileNo.BackColor = Drawing.Color.White
            txtMobileNo.ForeColor = Drawing.Color.Black
        End If

        'end of checks
        If strMsg <> "" Then
            ShowPopupMessage(strMsg, "Mandatory Fields Error", PopupMessageType.Message)
            Return False
        End If

        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim sqlQuery As String = ""

        ' An enabled code box means the code was typed for a new record; when it is disabled, as
        ' after btnGenerate_Click, the existence check is skipped.
        If txtCode.Enabled = True Then
            'check if code exists
            sqlQuery = "select code " & _
             "From Customer Where code='" & SqlText(Trim(txtCode.Text)) & "'"
            dt = oBase.GetSQLQuery(sqlQuery, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists", PopupMessageType.Message)
                txtCode.Focus()
                Return False
            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' Switches to new-record mode. Clearing Session("code") makes IsCustomerCodeValid fall back to
    ''' txtCode, and only Save and Cancel stay visible.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub
    ''' <summary>
    ''' Next numeric code is one more than the largest code containing no letters; codes 7, 12 and
    ''' C001 give 13, and with no qualifying rows IFNULL yields 0 + 1 = 1. The aggregate returns a
    ''' single row, and only the first row is read.
    ''' </summary>
    Function GenerateNewCode() As String
        Dim dt As New DataTable
        Dim sqlQuery As String = ""
        Dim newcode As String = 0
        Dim oBase As New BasePage

        sqlQuery = "select IFNULL(max(CAST(code AS SIGNED)),0) + 1 as code " & _
                    "  from customer where code not REGEXP '[a-zA-Z]'; "

        dt = oBase.GetSQLQuery(sqlQuery, Session("dbName"))

        For Each dr In dt.Rows
            newcode = dr("code")
            Exit For
        Next

        Return newcode.ToString

    End Function

    ''' <summary>
    ''' ValidatePopUp wires the modal's OK action to btnOk2 and hides btnOk; any other type uses
    ''' btnOk. Only the button named in OkControlID is shown, so the popup is closed through the
    ''' control the extender expects.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String, Optional messageType As PopupMessageType = PopupMessageType.Message)
        'messageType dictates the control name thats passed to the OkControlID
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
    ''' Soft delete: the row stays but is marked inactive with the delete time and the user from
    ''' Session("usercd"). Session("code") is cleared before RunSQL, which is fine because the query
    ''' text already holds the value. Control then returns to the customer list.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim strQuery As String = ""
        Dim oBase As New BasePage

        strQuery = "Update Customer set " & _
                    "   isactive = 0, " & _
                    "   dtDeleted = now(), " & _
                    "   deletedByUser = '" & SqlText(Session("usercd")) & "' " & _
                    "Where Code = '" & SqlText(Trim(Session("code"))) & "'"

        Session("code") = ""

        oBase.RunSQL(strQuery, Session("dbName"))

        Response.Redirect("CustomerListForm.aspx")
    End Sub
    ''' <summary>
    ''' Redirects only when IsCustomerCodeValid finds a code, which also stores it in
    ''' Session("code") for the next page.
    ''' </summary>
    Protected Sub lnkCustomerContact_Click(sender As Object, e As EventArgs) Handles lnkCustomerContact.Click
        If IsCustomerCodeValid() = True Then
            Response.Redirect("CustomerContactListForm.aspx")
        End If
    End Sub
    ''' <summary>
    ''' Ship-to and bill-to share one list page; Session("AdresType") is set to "S" here and to "B"
    ''' in lnkBillTo_Click before redirecting.
    ''' </summary>
    Protected Sub lnkShipTo_Click(sender As Object, e As EventArgs) Handles lnkShipTo.Click

        If IsCustomerCodeValid() = True Then
            Session("AdresType") = "S"
            Response.Redirect("CustomerAddressListForm.aspx")
        End If

    End Sub
    Protected Sub lnkBillTo_Click(sender As Object, e As EventArgs) Handles lnkBillTo.Click
        If IsCustomerCodeValid() = True Then
            Session("AdresType") = "B"
            Response.Redirect("CustomerAddressListForm.aspx")
        End If
    End Sub
    ''' <summary>
    ''' Three cases: an empty session code with a filled box copies the box into the session and
    ''' returns True. Both empty shows a popup and returns False. Otherwise the session already
    ''' holds a code and True is returned without changing it, even when the box text differs.
    ''' </summary>
    Function IsCustomerCodeValid() As Boolean
        If String.IsNullOrEmpty(Session("code")) = True And String.IsNullOrEmpty(txtCode.Text) = False Then
            Session("code") = txtCode.Text
            Return True
        End If

        If String.IsNullOrEmpty(txtCode.Text) = True And String.IsNullOrEmpty(Session("code")) = True Then
            ShowPopupMessage("Please enter customer code", "Required", PopupMessageType.Message)
            Return False
        Else
            Return True 'code has value..return True
        End If

    End Function


#Region " Search - Customer "
    ''' <summary>
    ''' Lists up to 20 active customers flagged isMotherBP whose name or code contains the search
    ''' text, sorted by name. Missing optional columns come back as empty strings, and currency gets
    ''' a fixed default. The popup is opened by client script after binding, so the grid is filled
    ''' when it shows.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim sqlQuery As String = ""

        sqlQuery = "select customerName as customerName, " & _
                   "       code, " & _
                   "       ifnull(paymentTerms,'') as paymentTerms, " & _
                   "       ifnull(currencyCode,'PHP') as currencyCode, " & _
                   "       ifnull(groupCode,'') as groupCode, " & _
                   "       ifnull(U_ShipToAddress,'') as U_ShipToAddress" & _
                   " From customer " & _
                    " where isActive = 1 " & _
                         "   AND isMotherBP = 1 " & _
                         "   AND (customerName LIKE '%" & SqlText(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
                         "        OR `code` LIKE '%" & SqlText(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%')" & _
                         " Order by customerName" & _
                         " Limit 20 "

        dt = oBase.GetSQLQuery(sqlQuery, Session("dbName"))

        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Bound grid cells hold HTML-encoded text, so decoding turns "&amp;amp;" back into "&amp;".
    ''' The flags BPGroup1 to BPGroup8 are checked in order; the first one set to "1" receives the
    ''' name and is reset to "0", so each selection fills exactly one target. If no flag is set, the
    ''' consolidating BP name and the code label receive the values.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs)
        Dim name = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim code = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)

        If Session("BPGroup1") = "1" Then
            chkBPGroup1.Text = name
            Session("BPGroup1") = "0"
            GoTo lastly
        End If

        If Session("BPGroup2") = "1" Then
            chkBPGroup2.Text = name
            Session("BPGroup2") = "0"
            GoTo lastly
        End If

        If Session("BPGroup3") = "1" Then
            chkBPGroup3.Text = name
            Session("BPGroup3") = "0"
            GoTo lastly
        End If

        If Session("BPGroup4") = "1" Then
            chkBPGroup4.Text = name
            Session("BPGroup4") = "0"
            GoTo lastly
        End If

        If Session("BPGroup5") = "1" Then
            chkBPGroup5.Text = name
            Session("BPGroup5") = "0"
            GoTo lastly
        End If

        If Session("BPGroup6") = "1" Then
            chkBPGroup6.Text = name
            Session("BPGroup6") = "0"
            GoTo lastly
        End If

        If Session("BPGroup7") = "1" Then
            chkBPGroup7.Text = name
            Session("BPGroup7") = "0"
            GoTo lastly
        End If

        If Session("BPGroup8") = "1" Then
            chkBPGroup8.Text = name
            Session("BPGroup8") = "0"
            GoTo lastly
        End If


        txtConsolidatingBP.Text = name
        lblCustomerCode.Text = code

' Every path ends here: the grid is emptied and the popup is hidden.
lastly:
        gvCustomerList.DataSource = Nothing
        gvCustomerList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

#End Region


#Region "User Defined Fields"
    ''' <summary>
    ''' Dynamic controls must be rebuilt during Init on every request, before view state and posted
    ''' values are loaded, or their input is lost. Trim turns a missing session value into "", so no
    ''' database name means no UDF controls.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) = "" Then
            Exit Sub
        End If
        CreateHeaderUDF()
    End Sub
    ''' <summary>
    ''' With no active field definitions, the main cell takes the full width and the UDF cell is
    ''' hidden. Otherwise each definition gets a div with a label plus a text box (validationType
    ''' "N") or a dropdown ("V"); any other validation type gets only the label. IDs are built from
    ''' aliasID with the prefixes lblU_, txtU_ and cboU_, so aliasID must be unique within a table
    ''' or the IDs collide.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim dtUDFHeader As New DataTable
        Dim strUDF As String = ""

        dtUDFHeader = CustomFields(g_TableName)
        If dtUDFHeader.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each dr In dtUDFHeader.Rows
            'Generate HTML for each User Defined Field (UDF)
            Dim myDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            myDiv.ID = "myDiv" & dr("aliasID")
            myDiv.Attributes.Add("class", "form-group")

            'Label
            Dim myLabel As New Label
            myLabel.ID = "lblU_" & dr("aliasID") & ""
            myLabel.Text = dr("descr")
            myLabel.Attributes.Add("for", "txtU_" & dr("aliasID"))
            myDiv.Controls.Add(myLabel)

            Select Case dr("validationType")

                Case "N"    'NONE (text field)
                    Dim myTextBox As New TextBox
                    myTextBox.ID = "txtU_" & dr("aliasID") & ""
                    myTextBox.CssClass = "form-control"
                    myTextBox.Text = ""

                    ' Numeric and date types become HTML5 input types. Date fields with structure
                    ' "T" become time inputs and all other structures date inputs; an unlisted
                    ' datatype keeps the default single-line box.
                    Select Case dr("datatype")
                        Case "A" 'Alphanumeric
                            myTextBox.TextMode = TextBoxMode.SingleLine
                        Case "T" 'Text
                            myTextBox.TextMode = TextBoxMode.MultiLine
                        Case "N" 'Numeric
                            myTextBox.Attributes.Add("type", "number")
                        Case "D" 'Date
                            Select Case dr("structuretype")
                                Case "D" 'Date
                                    myTextBox.Attributes.Add("type", "date")
                                Case "T" 'Time
                                    myTextBox.Attributes.Add("type", "time")
                                Case Else
                                    myTextBox.Attributes.Add("type", "date")
                            End Select
                    End Select

                    myDiv.Controls.Add(myTextBox)
                Case "V"
                    Dim cboUDF As New DropDownList
                    cboUDF.ID = "cboU_" & dr("aliasID")
                    PopulateDropDownUDF(cboUDF, dr("tableID"), dr("FieldID"))

                    cboUDF.CssClass = "form-control"
                    cboUDF.SelectedIndex = 0

                    myDiv.Controls.Add(cboUDF)

            End Select

            pnlUDF.Controls.Add(myDiv)

        Next
    End Sub
    ''' <summary>
    ''' Returns the active field definitions for one table, with the column names CreateHeaderUDF
    ''' reads.
    ''' </summary>
    Public Function CustomFields(tableID As String) As DataTable
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim strQuery As String = ""

        strQuery = "Select tableID, " & _
                   "       fieldID, " & _
                   "       aliasID, " & _
                   "       descr, " & _
                   "       datatype, " & _
                   "       structureType, " & _
                   "       typeSize, " & _
                   "       validationType, " & _
                   "       isActive, " & _
                   "       notNull from OUDF Where isActive = 1 " & _
                   "   And tableID = '" & SqlText(tableID) & "' "

        dt = oBase.GetSQLQuery(strQuery, Session("dbName"))

        Return dt

    End Function
    ''' <summary>
    ''' Replaces the list contents with the field's allowed values in indexID order, showing descr
    ''' and posting fldvalue.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim strQuery As String = ""

        strQuery = "select fldvalue, " & _
                   "       descr from UDF1 where tableID='" & SqlText(tableID) & "' " & _
                   "   and fieldID = '" & SqlText(fieldID) & "' Order by indexID "

        dt = oBase.GetSQLQuery(strQuery, Session("dbName"))
        cboUDF.Items.Clear()

        For Each dr In dt.Rows
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next
    End Sub

#End Region
    ''' <summary>
    ''' Passes the record type and currency to the reconciliation page through Session, with t=c in
    ''' the query string. The path is resolved from the application root, so the link works from any
    ''' folder.
    ''' </summary>
    Protected Sub btnRecon_Click(sender As Object, e As EventArgs) Handles btnRecon.Click
        Session("rtype") = "customer"
        Session("currency") = cboCurrency.SelectedValue
        Response.Redirect(Me.ResolveUrl("~/") & "Banking/Reconciliation.aspx?t=c")
    End Sub
#Region "Mailing Address"
    ''' <summary>
    ''' Adds a placeholder with an empty value first, then each active city as "city - province"
    ''' with cityCode as the value.
    ''' </summary>
    Sub PopulateCity()
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim strQuery As String = ""
        strQuery = "select cityCode," & _
                   "Concat(cityName,' - ',ProvinceName) as cityName from city where isActive = '1' ORDER BY cityName ASC"
        dt = oBase.GetSQLQuery(strQuery, Session("dbName"))
        cboCity2.Items.Clear()
        cboCity2.Items.Add(New ListItem("Select City", ""))
        For Each dr In dt.Rows
            cboCity2.Items.Add(New ListItem(dr("cityName"), dr("cityCode")))
        Next
    End Sub
    ''' <summary>
    ''' A Shared page method called from client script by the AutoCompleteExtender, which supplies
    ''' prefixText and count. Being Shared, it has no page instance, so Session is reached through
    ''' HttpContext.Current. Each item packs display text and code together, so the client receives
    ''' the city code as the value.
    ''' </summary>
    <ScriptMethod()>
    <WebMethod()>
    Public Shared Function SearchCity(prefixText As String, count As Integer) As List(Of String)
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim strQuery As String = ""

        strQuery = "select cityCode," & _
                   "Concat(cityName,' - ',ProvinceName) as cityName from city where isActive = '1' and cityName LIKE '%" & SqlText(Replace(prefixText, "\", "\\")) & "%' " & _
                   " ORDER BY cityName ASC"
        dt = oBase.GetSQLQuery(strQuery, HttpContext.Current.Session("dbName"))

        Dim CityList As New List(Of String)
        For Each dr In dt.Rows
            Dim itemC As String = AutoCompleteExtender.CreateAutoCompleteItem(dr("cityName"), dr("cityCode"))
            CityList.Add(itemC)
        Next

        Return CityList
    End Function

    ''' <summary>
    ''' Looks up the city by the text in cboCity. If several rows match, the loop leaves the last
    ''' row's values; with no match the fields keep their previous contents.
    ''' </summary>
    Sub PopulateRegionProvince()
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim strQuery As String = ""
        strQuery = "select provinceName,RegionName,provinceCode,RegionCode from city where cityCode = '" & SqlText(cboCity.Text) & "'"

        dt = oBase.GetSQLQuery(strQuery, Session("dbName"))
        For Each dr In dt.Rows
            txtRegion.Text = dr("RegionName")
            txtProvince.Text = dr("provinceName")
            lblRegion.Text = dr("RegionCode")
            lblProvince.Text = dr("provinceCode")
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the zip list as "zipcode - name" entries without a placeholder, so the first zip
    ''' code is selected by default.
    ''' </summary>
    Sub PopulateZipCode()
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim strQuery As String = ""
        strQuery = "select concat(zipcode,' ','-',' ',name) as name,zipid from ZIP where cityCode = '" & SqlText(cboCity.Text) & "' ORDER BY zipcode ASC"

        dt = oBase.GetSQLQuery(strQuery, Session("dbName"))
        cboZipcode.Items.Clear()
        For Each dr In dt.Rows
            cboZipcode.Items.Add(New ListItem(dr("name"), dr("zipid")))
        Next

    End Sub
    ''' <summary>
    ''' Both fills read cboCity.Text, so they only need the city selection to be posted before this
    ''' handler runs.
    ''' </summary>
    Protected Sub cboCity_SelectedIndexChanged(sender As Object, e As EventArgs)
        PopulateRegionProvince()
        PopulateZipCode()
    End Sub
#End Region

    ''' <summary>
    ''' Finds postable accounts with validFor 'N' whose code or name contains the search text. The
    ''' columns are aliased as code and customerName, and a popup script is registered after binding
    ''' so the results show at once.
    ''' </summary>
    Protected Sub btnsearchGL_Click(sender As Object, e As EventArgs) Handles btnsearchGL.Click
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim sqlQuery As String = ""

        sqlQuery = "select acctCode as code, " & _
                   "       acctName as customerName From oact " & _
                   " where Postable = 'Y' " & _
                   "    and validFor = 'N' " & _
                   "    and (acctCode like '%" & Trim(SqlText(txtsearchGL.Text.Replace("\", "\\"))) & "%' " & _
                   "        or acctName like '%" & Trim(SqlText(txtsearchGL.Text.Replace("\", "\\"))) & "%') " & _
                   "Order by acctCode "

        dt = oBase.GetSQLQuery(sqlQuery, Session("dbName"))

        gvlistGL.DataSource = dt
        gvlistGL.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowPaymentChequePop();", True)
    End Sub

    Protected Sub gvlistGL_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Only the text of the selected row's second cell is copied into the label.
        Dim name As String = gvlistGL.SelectedRow.Cells(1).Text

        lblGLname.Text = name
    End Sub

    ''' <summary>
    ''' A company name is required first. The generated code uses type "C", the session branch code
    ''' and the customer table. Disabling txtCode afterwards keeps the value fixed and makes
    ''' ValidateFields skip its duplicate check.
    ''' </summary>
    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        If txtName.Text = "" Then
            ShowPopupMessage("Please enter Company Name Before Generate", "No Company Name", PopupMessageType.Message)
            Exit Sub
        End If
        Dim oUtilities As New Utilities With {.dbname = Session("dbName")}

        txtCode.Text = oUtilities.GenerateBPNumber("C", Session("brcode"), "customer")
        txtCode.Enabled = False
        oUtilities = Nothing
    End Sub


End Class
