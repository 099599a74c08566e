' Serves the page where one customer address row in the customeraddress table is viewed, added,
' edited or deleted. The row is picked by session keys "address", "code" and "adrestype". On the
' first request, LoadData uses the session address to choose between an empty new-address form and
' a read-only view filled by ViewData. Edit unlocks the fields and reloads the zip list, and Save
' validates the input, checks for duplicates, then inserts or updates the row and fills the
' customer's empty default ship-to or bill-to address. The city and zip handlers fill the state
' and zip controls and rebuild the address text. Every query is built as text, with each value
' passed through SqlText inside single quotes.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Configuration.WebConfigurationManager
Imports QCore.Lib
Imports MySql.Data.MySqlClient

Public Class CustomerAddressForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formats the value as argument 0 of the session format "Q_FormatQty" when it is numeric.
    ''' Non-numeric input such as "abc" returns an empty string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim iString As String = ""

        If IsNumeric(iValue) Then
            iString = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return iString
    End Function

    ''' <summary>
    ''' Places the value as argument 0 of the session format string "Q_FormatPrice".
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim iString As String = ""

        If IsNumeric(iValue) Then
            iString = String.Format(Session("Q_FormatPrice"), iValue)
        End If

        Return iString
    End Function

    ''' <summary>
    ''' Places the value as argument 0 of the session format string "Q_FormatPercent".
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim iString As String = ""

        If IsNumeric(iValue) Then
            iString = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        Return iString
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, and MySqlHelper.EscapeString escapes
    ''' quotes and backslashes so the text can sit inside a quoted MySQL literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Runs before Load, so the master page header labels are filled on every request, postbacks
    ''' included.
    ''' </summary>
    Private Sub CustomerAddressForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Customer Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' Only the first load reads the record; postbacks keep control state. A new address
        ' takes the type chosen on the list.
        If Not IsPostBack Then
            LoadData()
            If Session("AddressType") <> Nothing And Session("address") = "" Then
                cboAdresType.SelectedValue = Session("AddressType")
            End If
        End If
    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("CustomerAddressListForm.aspx")
    End Sub
    ''' <summary>
    ''' Copies the user name, branch and department from the session into labels found on the master
    ''' page, and sets the module label to the given title.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblLabel As New Label
        lblLabel = CType(Me.Page.Master.FindControl("lblName"), Label)
        lblLabel.Text = Session("usernm")

        lblLabel = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        lblLabel.Text = Session("brnme")

        lblLabel = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        lblLabel.Text = Session("departmentName")

        lblLabel = CType(Me.Page.Master.FindControl("lblModule"), Label)
        lblLabel.Text = mTitle

    End Sub

    ''' <summary>
    ''' An empty session address means new-address mode: cleared, editable fields with only Save and
    ''' Cancel shown. Any other value shows that row read-only with Add New, Delete, Edit and
    ''' Cancel.
    ''' </summary>
    Public Sub LoadData()
        If Session("address").ToString = "" Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the row matching the session address, customer code and type. IFNULL turns NULL
    ''' columns into empty strings before they reach the controls.
    ''' </summary>
    Public Sub ViewData()
        Dim mData As New BasePage
        Dim mDs As New DataTable
        Dim mySQL As String = ""

        mySQL = "select ifnull(state,'') state,        ifnull(address, '') address,        ifnull(street,   '') street ,         ifnull(block,   '') block,          ifnull(zipcode, '') zipcode,        ifnull(city,    '') city,           ifnull(country, '') country,         ifnull(adrestype, '') adrestype" & _
                "   from customeraddress where address ='" & SqlText(Session("address")) & "' " & _
                "and cardcode =  '" & SqlText(Session("code")) & "' and adrestype = '" & SqlText(Session("adrestype")) & "'"

        mDs = mData.GetSQLQuery(mySQL, Session("dbName"))

        ' Only the first returned row is used. If no row matches, the controls keep their current
        ' values.
        For Each r In mDs.Rows
            txtAddress.Text = r("address")
            txtStreet.Text = r("street")
            txtBlock.Text = r("block")
            txtZipcode.Text = r("zipcode")
            cboZipcode.SelectedValue = r("zipcode")
            txtCity.Text = r("city")
            txtCountry.Text = r("country")
            txtState.Text = r("state")
            cboAdresType.SelectedValue = r("adrestype")
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Only the text boxes are emptied; the type and zip drop-downs keep their selection.
    ''' </summary>
    Public Sub ClearFields()
        txtAddress.Text = ""
        txtStreet.Text = ""
        txtBlock.Text = ""
        txtZipcode.Text = ""
        txtCity.Text = ""
        txtCountry.Text = ""
        txtState.Text = ""
    End Sub

    ''' <summary>
    ''' txtAddress is not toggled here. In read-only mode the zip drop-down is hidden, so only
    ''' txtZipcode shows the zip.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtStreet.Enabled = mEnable
        txtBlock.Enabled = mEnable
        txtZipcode.Enabled = mEnable
        cboZipcode.Enabled = mEnable
        txtCity.Enabled = mEnable
        txtCountry.Enabled = mEnable
        txtState.Enabled = mEnable
        cboAdresType.Enabled = mEnable
        If mEnable = False Then
            cboZipcode.Visible = False
        Else
            cboZipcode.Visible = True
        End If
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
        ' Rebuilds the zip list from the stored city name and keeps the saved zip selected when
        ' the list still offers it.
        PopulateZipCodeEdit()
    End Sub
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim mData As New DataTable
        If ValidateFields() = True Then
            Dim mySQL As String = ""
            Dim mCommon As New BasePage


            ' Insert path. A row with the same customer, address text and type blocks the save.
            If Session("address") = "" Then
                mySQL = "SELECT 1 FROM customeraddress where cardcode = '" & SqlText(Session("code")) & "' and address = '" & SqlText(txtAddress.Text) & "' AND adresType = '" & SqlText(cboAdresType.SelectedValue) & "'"
                mData = mCommon.GetSQLQuery(mySQL, Session("dbName"))
                If mData.Rows.Count > 0 Then
                    ShowPopupMessage("Address for customer already existing", "Invalid address")
                    Exit Sub
                End If
                mySQL = "Insert Into customeraddress ( cardcode,    address,     street,      block,       zipcode,     city,        country,     state,       adrestype    ) " & _
                "Values (  '" & SqlText(Session("code")) & "', " & _
                " '" & SqlText(Trim(txtAddress.Text)) & "', " & _
                " '" & SqlText(Trim(txtStreet.Text)) & "', " & _
                " '" & SqlText(Trim(txtBlock.Text)) & "', " & _
                " '" & SqlText(Trim(txtZipcode.Text)) & "', " & _
                " '" & SqlText(Trim(txtCity.Text)) & "', " & _
                " '" & SqlText(Trim(txtCountry.Text)) & "', " & _
                " '" & SqlText(Trim(txtState.Text)) & "', " & _
                " '" & SqlText(cboAdresType.SelectedValue) & "'" & _
                ");"
            Else
                ' Edit path. The duplicate check runs only when the address text changed, and it
                ' ignores the type, so an address of either type with the new name blocks the
                ' rename.
                If Session("address") <> txtAddress.Text Then
                    mySQL = "select 1 from customeraddress where cardcode = '" & SqlText(Session("code")) & "' and address = '" & SqlText(txtAddress.Text) & "'"
                    mData = mCommon.GetSQLQuery(mySQL, Session("dbName"))
                    If mData.Rows.Count > 0 Then
                        ShowPopupMessage("Address for customer already existing", "Invalid address")
                        Exit Sub
                    End If
                End If
                ' The row is found by the pre-edit address and type held in the session, which are
                ' replaced only after this save succeeds.
                mySQL = "Update customeraddress set" & _
                "    address        = '" & SqlText(Trim(txtAddress.Text)) & "', " & _
                "   street    = '" & SqlText(Trim(txtStreet.Text)) & "', " & _
                "   block   = '" & SqlText(Trim(txtBlock.Text)) & "', " & _
                "   zipcode  = '" & SqlText(Trim(txtZipcode.Text)) & "', " & _
                "   city       = '" & SqlText(Trim(txtCity.Text)) & "', " & _
                "   country    = '" & SqlText(Trim(txtCountry.Text)) & "', " & _
                "   state        = '" & SqlText(Trim(txtState.Text)) & "', " & _
                "   adrestype        = '" & SqlText(Trim(cboAdresType.SelectedValue)) & "'" & _
                "Where address= '" & SqlText(Session("address")) & "' and cardcode = '" & SqlText(Session("code")) & "' and adrestype = '" & SqlText(Session("adrestype")) & "' ;"
            End If

            mCommon.RunSQL(mySQL, Session("dbName"))

            'AFTER SAVING customer ADDRESS, UPDATE customer's UDF address if specified address is the default shiptoaddress or
            'default billtoaddress
            mySQL = "SELECT CASE WHEN '" & SqlText(cboAdresType.SelectedValue) & "' = 'S' THEN IFNULL(U_ShipToAddress, '') " & _
                    "       ELSE IFNULL(U_BillToAddress, '') END AS defaultAddress " & _
                    "FROM customer WHERE `code` = '" & SqlText(Session("code")) & "' " & _
                    "LIMIT 1"
            ' Reads the customer's current default for the saved type: U_ShipToAddress for type
            ' "S", U_BillToAddress for any other type.
            mData = mCommon.GetSQLQuery(mySQL, Session("dbName"))
            If mData.Rows.Count > 0 Then
                Dim defaultAddress As String = mData.Rows(0)("defaultAddress").ToString
                ' Only when that default is empty is an address of the same type copied into it.
                ' The first row returned becomes the default. For example, saving a customer's
                ' first "S" address while U_ShipToAddress is empty makes that address the ship-to
                ' default.
                If defaultAddress = "" Then
                    mySQL = "SELECT Address FROM customeraddress " & _
                            "WHERE CardCode = '" & SqlText(Session("code")) & "' "
                    ' Any type other than "S" is treated as "B", matching the CASE in the query
                    ' above.
                    If cboAdresType.SelectedValue = "S" Then
                        mySQL &= "AND AdresType = 'S' "
                    Else
                        mySQL &= "AND AdresType = 'B' "
                    End If

                    mData = mCommon.GetSQLQuery(mySQL, Session("dbName"))
                    If mData.Rows.Count > 0 Then
                        If cboAdresType.SelectedValue = "S" Then
                            mySQL = "UPDATE customer SET U_ShipToAddress = '" & SqlText(mData.Rows(0)("Address").ToString) & "' WHERE `code` = '" & SqlText(Session("code")) & "' "
                        Else
                            mySQL = "UPDATE customer SET U_BillToAddress = '" & SqlText(mData.Rows(0)("Address").ToString) & "' WHERE `code` = '" & SqlText(Session("code")) & "' "
                        End If

                        mCommon.RunSQL(mySQL, Session("dbName"))
                    End If
                End If
            End If

            ' Only the refresh after saving sits in this Try. The database calls above run outside
            ' it. A caught error is shown with single quotes removed from its message.
            Try
                ShowPopupMessage("Record Successfully Updated!", "Saved!")
                ' Keeps the session key in step with the saved name and type so ViewData and later
                ' saves find the row.
                Session("address") = Trim(txtAddress.Text)
                Session("adrestype") = cboAdresType.SelectedValue
                ' Returns to read-only mode and reloads the row through the session keys just
                ' updated.
                EnableFields(False)
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnDelete.Visible = True
                btnAddNew.Visible = True
            Catch ex As Exception
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Error!")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Country is the only required field. On failure, the popup is shown and focus moves to the
    ''' country box.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtCountry.Text) = "" Then
            ShowPopupMessage("Please enter Country", "No Country")
            txtCountry.Focus()
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Clearing the session address sends the next Save down the insert path instead of the update
    ''' path.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("address") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Only ValidatePopUp changes the rendering: it wires the modal's OK to btnOk2. All other types
    ''' use btnOk. Heading and text are set before the modal is shown.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String, Optional messageType As PopupMessageType = PopupMessageType.Message)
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
    ''' The popup message type to be displayed
    ''' </summary>
    Public Enum PopupMessageType
        ''' <summary>
        ''' ShowPopupMessage tells apart only ValidatePopUp; the other members render the same
        ''' there.
        ''' </summary>
        [Error]    'type error
        Message    'type information
        Warning    'type warning
        Success    'type success
        ValidatePopUp 'yes or no
    End Enum

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim mySQL As String = ""
        Dim mCommon As New BasePage

        ' The delete matches on address and customer code only, so rows of every type with this
        ' address text are removed.
        mySQL = "delete from customeraddress where address  ='" & SqlText(Session("address")) & "' and cardcode ='" & SqlText(Session("code")) & "'"
        mCommon.RunSQL(mySQL, Session("dbName"))
        Response.Redirect("CustomerAddressListForm.aspx")
    End Sub

    <ScriptMethod()> _
    <WebMethod()> _
    Public Shared Function SearchCityAddress(prefixText As String, count As Integer) As List(Of String)
        Dim mDs As New DataTable
        Dim mData As New BasePage
        Dim mySQL As String = ""
        ' The user's backslash is doubled before escaping, so LIKE ends up matching it literally.
        ' "%" and "_" are not escaped and still act as wildcards. Only active cities are returned,
        ' ordered by name.
        mySQL = "select cityCode,Concat(cityName,' - ',ProvinceName) as cityName" & _
                " from city" & _
                " where isActive = '1' and cityName LIKE '%" & SqlText(Replace(prefixText, "\", "\\")) & "%'" & _
                "  ORDER BY cityName ASC"

        mDs = mData.GetSQLQuery(mySQL, HttpContext.Current.Session("dbName"))
        Dim passData As New List(Of String)
        For Each r In mDs.Rows
            ' Each item pairs the display text "cityName - ProvinceName" with the city code as its
            ' value.
            Dim myCom = AjaxControlToolkit.AutoCompleteExtender.CreateAutoCompleteItem(r("cityName"), r("cityCode"))
            passData.Add(myCom)
        Next
        Return passData
    End Function

    ''' <summary>
    ''' State is filled first, so the address text rebuilt there still holds the old zip.
    ''' PopulateZipCode then replaces the zip.
    ''' </summary>
    Protected Sub cboCity_TextChanged(sender As Object, e As EventArgs)
        PopulateRegionProvince()
        PopulateZipCode()
    End Sub

    Sub PopulateRegionProvince()
        Dim mDs As New DataTable
        Dim mData As New BasePage
        Dim mySQL As String = ""
        ' cboCity.Text is matched against cityCode, so the control is expected to hold a city code
        ' at this point.
        mySQL = "select provinceName,RegionName,provinceCode,RegionCode from city where cityCode = '" & SqlText(cboCity.Text) & "'"
        mDs = mData.GetSQLQuery(mySQL, Session("dbName"))
        ' With several matching rows, the last row's region code is kept. A found city locks the
        ' state box; no match leaves it editable.
        For Each r In mDs.Rows
            txtState.Text = r("RegionCode")
        Next
        If mDs.Rows.Count >= 1 Then
            txtState.Enabled = False
        Else
            txtState.Enabled = True
        End If
        ' The address text is composed from block, street, city text box and zip. For example,
        ' block "12", street "Main", city "Town" and an empty zip give "12, Main, Town ".
        txtAddress.Text = txtBlock.Text & ", " & txtStreet.Text & ", " & txtCity.Text & " " & txtZipcode.Text
    End Sub

    Sub PopulateZipCode()
        Dim mDs As New DataTable
        Dim mData As New BasePage
        Dim mySQL As String = ""
        ' Each list item shows "zipcode - name" and carries the bare zipcode as its value.
        mySQL = "select concat(zipcode,' ','-',' ',name) as name,zipid,zipcode from ZIP where cityCode = '" & SqlText(cboCity.Text) & "' ORDER BY zipcode ASC"
        mDs = mData.GetSQLQuery(mySQL, Session("dbName"))
        cboZipcode.Items.Clear()
        txtZipcode.Text = ""
        For Each r In mDs.Rows
            cboZipcode.Items.Add(New ListItem(r("name"), r("zipcode")))
        Next

        ' After refilling, SelectedValue is the first item's zipcode, or an empty string when the
        ' city has no zips. A non-empty list locks the zip text box to the drop-down's value.
        txtZipcode.Text = cboZipcode.SelectedValue
        If mDs.Rows.Count >= 1 Then
            txtZipcode.Enabled = False
        Else
            txtZipcode.Enabled = True
        End If
    End Sub

    Sub PopulateZipCodeEdit()
        Dim mDs As New DataTable
        Dim mData As New BasePage
        Dim mySQL As String = ""
        ' The city codes are resolved from the city name inside the query.
        mySQL = "select concat(zipcode,' ','-',' ',name) as name,zipid,zipcode from ZIP where cityCode IN (select citycode from city where cityName = '" & SqlText(txtCity.Text) & "') ORDER BY zipcode ASC"
        mDs = mData.GetSQLQuery(mySQL, Session("dbName"))
        ' The stored zip is kept before the list and text box are cleared, so it can be selected
        ' again below.
        Dim mStoredZip As String = txtZipcode.Text
        cboZipcode.Items.Clear()
        txtZipcode.Text = ""
        For Each r In mDs.Rows
            cboZipcode.Items.Add(New ListItem(r("name"), r("zipcode")))
        Next

        ' If the stored zip is not in the new list, the first item stays selected and replaces it.
        If cboZipcode.Items.FindByValue(mStoredZip) IsNot Nothing Then
            cboZipcode.SelectedValue = mStoredZip
        End If
        txtZipcode.Text = cboZipcode.SelectedValue
        If mDs.Rows.Count >= 1 Then
            txtZipcode.Enabled = False
        Else
            txtZipcode.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Copies the chosen zip into the text box and rebuilds the address text in the same block,
    ''' street, city, zip order.
    ''' </summary>
    Protected Sub cboZipcode_SelectedIndexChanged(sender As Object, e As EventArgs)
        txtZipcode.Text = cboZipcode.SelectedValue
        txtAddress.Text = txtBlock.Text & ", " & txtStreet.Text & ", " & txtCity.Text & " " & txtZipcode.Text
    End Sub
End Class
