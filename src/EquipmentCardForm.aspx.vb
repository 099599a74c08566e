Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail

Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

''' <summary>
''' Shows, creates and edits one equipment card, chosen by Session("insID"), together with custom
''' fields whose definitions are read from OUDF for the table name in g_TableName. At Init, the
''' master-page labels are filled. When a database name is in session, pnlUDF also gets a label and
''' a textbox or dropdown for each active custom field, with IDs "txtU_" or "cboU_" plus the alias,
''' so later methods can find them with FindControl. On the first load, LoadData picks one of two
''' modes: new-entry mode when insID is empty, or read-only view mode otherwise. btnPost_Click then
''' builds a parameterised INSERT or UPDATE that includes the custom columns, runs it through
''' RunCommand, and reloads the view from the database. Item and customer search buttons fill grids
''' whose selected row is copied back into the form, and PopulateItems lists the service calls that
''' match the current serial, customer and item.
''' </summary>
Public Class EquipmentCardForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Table ID used to filter OUDF rows. CreateHeaderUDF, ClearFields, EnableFields, ViewData and
    ''' btnPost_Click all pass it to CustomFields, so they all work over the same field list in the
    ''' same order.
    ''' </summary>
    Dim g_TableName As String = "equipmentcard"

    ''' <summary>
    ''' Shared query helper. Page_Load binds it to the MySQL connection on every request, so methods
    ''' that use it must run after Load. Parameters are queued with AddParameter just before each
    ''' GetDataSet call that consumes them.
    ''' </summary>
    Dim db As New VBDBHelper.VBDBHelper
    ''' <summary>
    ''' Returns an empty string for non-numeric input. Otherwise the value goes through CDbl and the
    ''' format string in Session("Q_FormatQty"). For example, if that format were "{0:N2}", the
    ''' input "1234.5" would come out as "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Same pattern as DisplayQty, using Session("Q_FormatPrice"). ViewData uses it to show numeric
    ''' custom fields, so every numeric custom value is displayed in the price format.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As String) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Formats a Double with the composite format held in Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Init runs before Load, so the login check and the master labels are settled before any data
    ''' is read.
    ''' </summary>
    Private Sub EquipmentCardForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Equipment Card")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oBase As New BasePage
        ' The page object and helper are new on every request, so the connection string from the
        ' session's database name has to be attached again on each request, postbacks included.
        db.CreateDBObjects(oBase.GetConnection(Session("dbname")).ConnectionString, VBDBHelper.VBDBHelper.DbProviders.MySQL)
        ' Only the first GET loads data. On postbacks the controls keep their values from view
        ' state, and the event handlers decide what to refresh.
        If Not IsPostBack Then
            Session("transType") = ""
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Response.Redirect("EquipmentCardListForm.aspx")
    End Sub

    ''' <summary>
    ''' Response.Redirect with one argument ends the request, so the label code below runs only when
    ''' a user code is in session. Each FindControl expects the master page to contain a Label with
    ''' that ID.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' In VB a missing session value and an empty string both compare equal to Nothing here, so
        ' either one sends the user to the login page.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim label As Label = New Label
        label = CType(Me.Page.Master.FindControl("lblName"), Label)
        label.Text = Session("usernm")

        label = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        label.Text = Session("brnme")

        label = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        label.Text = Session("departmentName")

        label = CType(Me.Page.Master.FindControl("lblModule"), Label)
        label.Text = mTitle
    End Sub

    ''' <summary>
    ''' Switches the page between new-entry mode (fields cleared and editable, Post/Cancel and the
    ''' search links shown) and view mode (fields locked, Add New/Edit/Add Service shown), then
    ''' refreshes the service call grid.
    ''' </summary>
    Public Sub LoadData()
        ' A missing session value also compares equal to "" in VB, so opening the page with no
        ' insID gives new-entry mode.
        If Session("insID") = "" Then
            ClearFields()
            EnableFields(True)
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True

            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = False
            btnEdit.Visible = False
            btnAddService.Visible = False

            lnkSearchCustomer.Style.Add("display", "inline")
            lnkSearchItem.Style.Add("display", "inline")
        Else
            EnableFields(False)
            InitializeSession()
            ViewData()
            btnPost.Visible = False
            btnCancel.Visible = False

            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = True
            btnEdit.Visible = True
            btnAddService.Visible = True

            lnkSearchCustomer.Style.Add("display", "none")
            lnkSearchItem.Style.Add("display", "none")
        End If

        ' Runs in both modes. In new-entry mode the serial, customer and item boxes are blank, so
        ' the grid shows only calls whose keys equal empty strings.
        PopulateItems()


    End Sub

    ''' <summary>
    ''' Reads one equipment card by insID and copies its columns into the standard controls and into
    ''' the dynamic custom-field controls created by CreateHeaderUDF.
    ''' </summary>
    Public Sub ViewData()
        Dim oBase As New BasePage
        Dim ds As New DataTable
        Dim row As Object
        Dim sSql As String = ""
        Dim sUDF As String = ""

        Dim drFields As Object
        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        ' Each custom column is wrapped in ifnull(...,'') so it returns '' instead of DBNull and
        ' can be assigned to a Text property. For aliases Color and Size the result is
        ' "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,". The trailing comma is
        ' absorbed because sUDF is spliced in just before "e.city".
        For Each drFields In dt.Rows
            If Trim(sUDF) = "" Then
                sUDF = "ifnull(U_" & drFields("aliasID") & ",'') as U_" & drFields("aliasID") & ","
            Else
                sUDF = sUDF & "ifnull(U_" & drFields("aliasID") & ",'') as U_" & drFields("aliasID") & ","
            End If
        Next

        sSql = "select  " & _
            "  ifnull(e.customerCode,'') as customerCode, " & _
            "  e.custmrName, " & _
            "  e.contactCod, " & _
            "  ifnull(e.manufSN,'') manufSN , " & _
            "  e.internalSN, " & _
            "  e.warranty, " & _
            "  e.wrrntyStrt, " & _
            "  e.wrrntyEnd, " & _
            "  e.itemCode, " & _
            "  e.itemName, " & _
            "  e.itemGroup, " & _
            "  e.manufDate, " & _
            "  e.delivery, " & _
            "  e.deliveryNo, " & _
            "  e.invoice, " & _
            "  e.invoiceNum, " & _
            "  e.cntctPhone, " & _
            "  e.street, " & _
            "  e.block, " & _
            "  ifnull(e.building,'') as building, " & _
            "  e.zip, " & sUDF & _
            "  e.city, " & _
            "  e.country, " & _
            "  e.state, " & _
            "  e.instLction, " & _
            "  e.`status`, " & _
            "  e.technician, " & _
            "  e.territory, " & _
            "  IFNULL(e.dtFirstPM, '') AS dtFirstPM, " & _
            "  IFNULL(e.dtSecondPM, '') AS dtSecondPM, " & _
            "  IFNULL(e.dtThirdPM, '') AS dtThirdPM, " & _
            "  IFNULL(e.dtFourthPM, '') AS dtFourthPM, " & _
            "  IFNULL(e.warrantyTemplate, '') AS warrantyTemplate " & _
            "From equipmentcard e " & _
            "Where e.insID=@insID"

        ' The parameter name is given without "@" here, unlike the other helper calls in this
        ' page. The value is the trimmed session key.
        db.AddParameter("insID", Trim(Session("insID")))
        ds = db.GetDataSet(sSql, CommandType.Text, ConnectionState.Open).Tables(0)

        ' Only the first row is used (see Exit For below). When no row matches, the controls keep
        ' whatever values they already had.
        For Each row In ds.Rows
            txtMfrSerialNo.Text = row("manufSN")
            cboStatus.SelectedValue = row("status")
            txtSerialNo.Text = row("internalSN")
            txtItemcode.Text = row("itemCode")
            txtItemName.Text = row("itemName")
            txtBpCode.Text = row("customerCode")
            txtTechician.Text = row("technician")
            txtBPName.Text = row("custmrName")
            txtTerritory.Text = row("territory")
            cboContactPerson.SelectedValue = row("contactCod")
            txtTelephone.Text = row("cntctPhone")
            txtStreet.Text = row("street")
            txtBuilding.Text = row("Building")
            txtZipCode.Text = row("zip")
            txtBlock.Text = row("block")
            txtCity.Text = row("city")
            txtState.Text = row("state")
            txtCountry.Text = row("country")
            txtLocation.Text = row("instLction")
            txtFirstPM.Text = row("dtFirstPM")
            txtSecondPM.Text = row("dtSecondPM")
            txtThirdPM.Text = row("dtThirdPM")
            txtFourthPM.Text = row("dtFourthPM")
            lnkWarrantyTemplate.InnerText = row("warrantyTemplate")

            Dim drUDF As Object
            For Each drUDF In dt.Rows
                If Trim(sUDF) = "" Then
                    sUDF = "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                Else
                    sUDF = sUDF & "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                End If

                ' dataType chooses the display. "A" and "T" show the raw text, "N" goes through
                ' DisplayPrice, and "D" is reformatted to yyyy-MM-dd, which is the value format
                ' HTML date inputs expect.
                If drUDF("dataType") = "A" OrElse drUDF("dataType") = "T" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txt2 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                            txt2.Text = row("U_" & drUDF("aliasID"))
                        Case "V"
                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                            ' A dropdown is set only when the stored value is one of its items.
                            ' Otherwise it stays on the first item selected in CreateHeaderUDF,
                            ' which avoids assigning a SelectedValue that is not in the list.
                            If cboUDF.Items.FindByValue(CStr(row("U_" & drUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = row("U_" & drUDF("aliasID"))
                            End If
                    End Select
                ElseIf drUDF("dataType") = "N" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txt1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                            txt1.Text = DisplayPrice(row("U_" & drUDF("aliasID")))
                        Case "V"
                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                            If cboUDF.Items.FindByValue(CStr(row("U_" & drUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = row("U_" & drUDF("aliasID"))
                            End If
                    End Select
                ElseIf drUDF("dataType") = "D" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txt4 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                            ' A value that is not a date, including the '' returned by ifnull for
                            ' NULL, leaves the date box unchanged.
                            If IsDate(row("U_" & drUDF("aliasID"))) Then txt4.Text = Format(CDate(row("U_" & drUDF("aliasID"))), "yyyy-MM-dd")
                    End Select
                End If

            Next

            ' Stops after the first row, since insID is used as the record key.
            Exit For
        Next
    End Sub


    ''' <summary>
    ''' Resets every standard field and every custom-field control to empty or to the first list
    ''' item. The dynamic controls must already exist, which pnlUDF_Init ensures on every request.
    ''' </summary>
    Public Sub ClearFields()
        txtMfrSerialNo.Text = ""
        ' SelectedIndex 0 requires the status and contact lists to have at least one item.
        cboStatus.SelectedIndex = 0
        txtSerialNo.Text = ""
        txtItemcode.Text = ""
        txtItemName.Text = ""
        txtBpCode.Text = ""
        txtTechician.Text = ""
        txtBPName.Text = ""
        txtTerritory.Text = ""
        cboContactPerson.SelectedIndex = 0
        txtTelephone.Text = ""
        txtStreet.Text = ""
        txtBuilding.Text = ""
        txtZipCode.Text = ""
        txtBlock.Text = ""
        txtCity.Text = ""
        txtState.Text = ""
        txtCountry.Text = ""
        txtLocation.Text = ""
        txtFirstPM.Text = ""
        txtSecondPM.Text = ""
        txtThirdPM.Text = ""
        txtFourthPM.Text = ""

        Dim drUDF As Object
        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        ' Custom controls are reset by validationType only, because that alone decides whether a
        ' textbox ("N") or a dropdown ("V") was created.
        For Each drUDF In dt.Rows
            Select Case drUDF("validationType")
                Case "N"
                    Dim txt3 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                    txt3.Text = ""
                Case "V"
                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                    cboUDF.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Turns input on or off for the standard fields and the custom-field controls together.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtMfrSerialNo.Enabled = mEnable
        cboStatus.Enabled = mEnable
        txtSerialNo.Enabled = mEnable
        txtItemcode.Enabled = mEnable
        ' Item name, customer code and customer name are always locked, whatever mEnable is. They
        ' are filled only by the search pickers (OnSelectedItemIndexChanged and
        ' OnSelectedCustomerIndexChanged), so the code and name stay paired.
        txtItemName.Enabled = False
        txtBpCode.Enabled = False
        txtTechician.Enabled = mEnable
        txtBPName.Enabled = False
        txtTerritory.Enabled = mEnable
        cboContactPerson.Enabled = mEnable
        txtTelephone.Enabled = mEnable
        txtStreet.Enabled = mEnable
        txtBuilding.Enabled = mEnable
        txtZipCode.Enabled = mEnable
        txtBlock.Enabled = mEnable
        txtCity.Enabled = mEnable
        txtState.Enabled = mEnable
        txtCountry.Enabled = mEnable
        txtLocation.Enabled = mEnable
        txtFirstPM.Enabled = mEnable
        txtSecondPM.Enabled = mEnable
        txtThirdPM.Enabled = mEnable
        txtFourthPM.Enabled = mEnable

        Dim drUDF As Object
        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        For Each drUDF In dt.Rows
            Select Case drUDF("validationType")
                Case "N"
                    Dim txt3 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                    txt3.Enabled = mEnable
                Case "V"
                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                    cboUDF.Enabled = mEnable
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Saves the form. An empty insID inserts a new card; otherwise the card with that insID is
    ''' updated. After a successful save the page returns to view mode with the stored values
    ''' reloaded.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPost.Click

        ' Nothing is written unless the item and customer fields are filled. ValidateFields has
        ' already shown the popup when this returns.
        If ValidateFields() = False Then
            Exit Sub
        End If

        Dim sSql As String
        Dim cmd As New MySqlCommand
        Dim sFirstPM As String
        Dim sSecondPM As String
        Dim sThirdPM As String
        Dim sFourthPM As String

        sSql = ""
        sFirstPM = ""
        sSecondPM = ""
        sThirdPM = ""
        sFourthPM = ""

        ' Preventive-maintenance dates are normalised to yyyy-MM-dd through CDate, which parses
        ' using the current culture. Empty boxes stay "", and the SQL CASE expressions turn ""
        ' into NULL.
        If txtFirstPM.Text <> "" Then
            sFirstPM = Format(CDate(txtFirstPM.Text), "yyyy-MM-dd")
        End If

        If txtSecondPM.Text <> "" Then
            sSecondPM = Format(CDate(txtSecondPM.Text), "yyyy-MM-dd")
        End If

        If txtThirdPM.Text <> "" Then
            sThirdPM = Format(CDate(txtThirdPM.Text), "yyyy-MM-dd")
        End If

        If txtFourthPM.Text <> "" Then
            sFourthPM = Format(CDate(txtFourthPM.Text), "yyyy-MM-dd")
        End If

        ' Insert path. Column names (sFld) and value placeholders (sUDFValue) are built in the
        ' same loop and in the same order, so each U_ column lines up with its value.
        If Session("insID") = "" Then
            Dim sFld As String = ""
            Dim sUDFValue As String = ""
            Dim dt As New DataTable
            dt = CustomFields(g_TableName)
            Dim drFields As Object

            ' Example: custom fields Color (A, N) and Qty (N, N) with no parameters on cmd yet
            ' give sFld "U_Color,U_Qty," and sUDFValue "@udf0,@udf1,". Both strings end in a
            ' comma, so they fit just before isActive in the statement.
            For Each drFields In dt.Rows
                If Trim(sFld) = "" Then
                    sFld = "U_" & drFields("aliasID") & ","
                Else
                    sFld = sFld & "U_" & drFields("aliasID") & ","
                End If

                If drFields("dataType") = "A" OrElse drFields("dataType") = "T" Then
                    Select Case drFields("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFields("aliasID")), TextBox)
                            Dim sParam As String = AddUDFParameter(cmd, Trim(txt.Text))
                            If Trim(sUDFValue) = "" Then
                                sUDFValue = sParam & ","
                            Else
                                sUDFValue = sUDFValue & sParam & ","
                            End If
                        Case "V"
                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drFields("aliasID")), DropDownList)
                            Dim sParam As String = AddUDFParameter(cmd, Trim(cboUDF.SelectedValue))
                            If Trim(sUDFValue) = "" Then
                                sUDFValue = sParam & ","
                            Else
                                sUDFValue = sUDFValue & sParam & ","
                            End If
                    End Select
                ElseIf drFields("dataType") = "N" Then
                    Select Case drFields("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFields("aliasID")), TextBox)
                            ' A numeric custom field must parse. An empty or non-numeric entry
                            ' shows a popup and leaves the sub before anything is written. CDbl
                            ' followed by CStr normalises the text, so for example "007.50" is
                            ' stored as "7.5".
                            If IsNumeric(txt.Text) Then
                                Dim sParam As String = AddUDFParameter(cmd, CStr(CDbl(txt.Text)))
                                If Trim(sUDFValue) = "" Then
                                    sUDFValue = sParam & ","
                                Else
                                    sUDFValue = sUDFValue & sParam & ","
                                End If
                            Else
                                ' Apostrophes are removed because ShowPopupMessage places the text
                                ' inside a single-quoted JavaScript string.
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drFields("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If
                        Case "V"
                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drFields("aliasID")), DropDownList)
                            If IsNumeric(cboUDF.SelectedValue) Then
                                Dim sParam As String = AddUDFParameter(cmd, CStr(CDbl(cboUDF.SelectedValue)))
                                If Trim(sUDFValue) = "" Then
                                    sUDFValue = sParam & ", "
                                Else
                                    sUDFValue = sUDFValue & sParam & ", "
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drFields("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If
                    End Select
                ElseIf drFields("dataType") = "D" Then
                    Select Case drFields("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFields("aliasID")), TextBox)
                            Dim sParam As String = AddUDFParameter(cmd, Trim(txt.Text))
                            ' For a date custom field the same parameter appears twice in a CASE,
                            ' so an empty box is stored as NULL instead of ''.
                            sUDFValue = sUDFValue & "CASE WHEN " & sParam & " = '' THEN NULL ELSE " & sParam & " END,"
                    End Select
                End If
            Next

            ' New cards get fixed values for the fields this form does not edit: contactCod '0',
            ' warranty 'N', itemGroup '0', and NULL for the warranty, manufacture, delivery and
            ' invoice columns. They also get isActive 1, the server time, and the current user as
            ' creator.
            sSql = "Insert Into equipmentCard ( " & _
                "  customerCode, " & _
                "  custmrName, " & _
                "  contactCod, " & _
                "  manufSN, " & _
                "  internalSN, " & _
                "  warranty, " & _
                "  wrrntyStrt, " & _
                "  wrrntyEnd, " & _
                "  itemCode, " & _
                "  itemName, " & _
                "  itemGroup, " & _
                "  manufDate, " & _
                "  delivery, " & _
                "  deliveryNo, " & _
                "  invoice, " & _
                "  invoiceNum, " & _
                "  cntctPhone, " & _
                "  street, " & _
                "  block, " & _
                "  building, " & _
                "  zip, " & _
                "  city, " & _
                "  country, " & _
                "  state, " & _
                "  instLction, " & _
                "  `status`, " & _
                "  technician, " & _
                "  territory, " & _
            sFld & _
                "  isActive, " & _
                "  dtAdded, " & _
                "  addedByUser, " & _
                "  dtFirstPM, " & _
                "  dtSecondPM, " & _
                "  dtThirdPM, " & _
                "  dtFourthPM " & _
                ") Values ( " & _
                "  @customerCode, " & _
                "  @custmrName, " & _
                "  '0', " & _
                "  @manufSN, " & _
                "  @internalSN, " & _
                "  'N', " & _
                "  null, " & _
                "  null, " & _
                "  @itemCode, " & _
                "  @itemName, " & _
                "  '0', " & _
                "  null, " & _
                "  null, " & _
                "  null, " & _
                "  null, " & _
                "  null, " & _
                "  @cntctPhone, " & _
                "  @street, " & _
                "  @block, " & _
                "  @building, " & _
                "  @zip, " & _
                "  @city, " & _
                "  @country, " & _
                "  @state, " & _
                "  @instLction, " & _
                "  @status, " & _
                "  @technician, " & _
                "  @territory, " & _
            sUDFValue & _
                "  1, " & _
                "  now(), " & _
                "  @usercd, " & _
                "   CASE WHEN @dtFirstPM = '' THEN NULL ELSE @dtFirstPM END, " & _
                "   CASE WHEN @dtSecondPM = '' THEN NULL ELSE @dtSecondPM END, " & _
                "   CASE WHEN @dtThirdPM = '' THEN NULL ELSE @dtThirdPM END, " & _
                "   CASE WHEN @dtFourthPM = '' THEN NULL ELSE @dtFourthPM END " & _
                ")"
        Else
            ' Update path. Each custom field becomes one "U_alias = @udfN," pair, built in the
            ' same field order and by the same type rules as the insert path.
            Dim sUDFValue As String = ""
            Dim dt As New DataTable
            dt = CustomFields(g_TableName)
            Dim drFields As Object
            For Each drFields In dt.Rows
                If drFields("dataType") = "A" OrElse drFields("dataType") = "T" Then
                    Select Case drFields("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFields("aliasID")), TextBox)
                            Dim sParam As String = AddUDFParameter(cmd, Trim(txt.Text))
                            If Trim(sUDFValue) = "" Then
                                sUDFValue = "U_" & drFields("aliasID") & " = " & sParam & ","
                            Else
                                sUDFValue = sUDFValue & "U_" & drFields("aliasID") & " = " & sParam & ","
                            End If
                        Case "V"
                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drFields("aliasID")), DropDownList)
                            Dim sParam As String = AddUDFParameter(cmd, Trim(cboUDF.SelectedValue))
                            If Trim(sUDFValue) = "" Then
                                sUDFValue = "U_" & drFields("aliasID") & " = " & sParam & ","
                            Else
                                sUDFValue = sUDFValue & "U_" & drFields("aliasID") & " = " & sParam & ","
                            End If
                    End Select
                ElseIf drFields("dataType") = "N" Then
                    Select Case drFields("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFields("aliasID")), TextBox)
                            If IsNumeric(txt.Text) Then
                                Dim sParam As String = AddUDFParameter(cmd, CStr(CDbl(txt.Text)))
                                If Trim(sUDFValue) = "" Then
                                    sUDFValue = "U_" & drFields("aliasID") & " = " & sParam & ","
                                Else
                                    sUDFValue = sUDFValue & "U_" & drFields("aliasID") & " = " & sParam & ","
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drFields("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If
                        Case "V"
                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drFields("aliasID")), DropDownList)
                            If IsNumeric(cboUDF.SelectedValue) Then
                                Dim sParam As String = AddUDFParameter(cmd, CStr(CDbl(cboUDF.SelectedValue)))
                                If Trim(sUDFValue) = "" Then
                                    sUDFValue = "U_" & drFields("aliasID") & " = " & sParam & ", "
                                Else
                                    sUDFValue = sUDFValue & "U_" & drFields("aliasID") & " = " & sParam & ", "
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drFields("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If
                    End Select
                ElseIf drFields("dataType") = "D" Then
                    Select Case drFields("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drFields("aliasID")), TextBox)
                            Dim sParam As String = AddUDFParameter(cmd, Trim(txt.Text))
                            sUDFValue = sUDFValue & "U_" & drFields("aliasID") & " = CASE WHEN " & sParam & " = '' THEN NULL ELSE " & sParam & " END,"
                    End Select
                End If
            Next

            ' The update writes the same fixed values as the insert to the non-edited columns, so
            ' saving from this form resets them. It also records the modification time and user.
            sSql = "Update equipmentCard Set " & _
            "  customerCode = @customerCode, " & _
            "  custmrName = @custmrName, " & _
            "  contactCod = '0', " & _
            "  manufSN = @manufSN, " & _
            "  internalSN = @internalSN, " & _
            "  warranty = 'N', " & _
            "  wrrntyStrt = null, " & _
            "  wrrntyEnd = null, " & _
            "  itemCode = @itemCode, " & _
            "  itemName = @itemName, " & _
            "  itemGroup = '0', " & _
            "  manufDate = null, " & _
            "  delivery = null, " & _
            "  deliveryNo = null, " & _
            "  invoice = null, " & _
            "  invoiceNum = null, " & _
            "  cntctPhone = @cntctPhone, " & _
            "  street = @street, " & _
            "  block = @block, " & _
            "  building = @building, " & _
            "  zip = @zip, " & _
            "  city = @city, " & _
            "  country = @country, " & _
            "  state = @state, " & _
            "  instLction = @instLction, " & _
            "  `status` = @status, " & _
            "  technician = @technician, " & _
            "  territory =  @territory," & _
            sUDFValue & _
            "  dtlastModified = now(), " & _
            "  lastModifiedByUser = @usercd, " & _
            "  dtFirstPM = CASE WHEN @dtFirstPM = '' THEN NULL ELSE @dtFirstPM END, " & _
            "  dtSecondPM = CASE WHEN @dtSecondPM = '' THEN NULL ELSE @dtSecondPM END, " & _
            "  dtThirdPM = CASE WHEN @dtThirdPM = '' THEN NULL ELSE @dtThirdPM END, " & _
            "  dtFourthPM = CASE WHEN @dtFourthPM = '' THEN NULL ELSE @dtFourthPM END " & _
            " Where insID=@insID"

            ' The key comes from the session rather than from a form field, so an edit always
            ' targets the card that was loaded.
            cmd.Parameters.AddWithValue("@insID", CStr(Session("insID")))
        End If

        ' The standard parameters are added after the custom ones. Because AddUDFParameter numbers
        ' from the current count, the custom names start at @udf0 and cannot collide with these
        ' names.
        cmd.Parameters.AddWithValue("@customerCode", txtBpCode.Text)
        cmd.Parameters.AddWithValue("@custmrName", txtBPName.Text)
        cmd.Parameters.AddWithValue("@manufSN", txtMfrSerialNo.Text)
        cmd.Parameters.AddWithValue("@internalSN", txtSerialNo.Text)
        cmd.Parameters.AddWithValue("@itemCode", txtItemcode.Text)
        cmd.Parameters.AddWithValue("@itemName", txtItemName.Text)
        cmd.Parameters.AddWithValue("@cntctPhone", txtTelephone.Text)
        cmd.Parameters.AddWithValue("@street", txtStreet.Text)
        cmd.Parameters.AddWithValue("@block", txtBlock.Text)
        cmd.Parameters.AddWithValue("@building", txtBuilding.Text)
        cmd.Parameters.AddWithValue("@zip", txtZipCode.Text)
        cmd.Parameters.AddWithValue("@city", txtCity.Text)
        cmd.Parameters.AddWithValue("@country", txtCountry.Text)
        cmd.Parameters.AddWithValue("@state", txtState.Text)
        cmd.Parameters.AddWithValue("@instLction", txtLocation.Text)
        cmd.Parameters.AddWithValue("@status", cboStatus.SelectedValue)
        cmd.Parameters.AddWithValue("@technician", txtTechician.Text)
        cmd.Parameters.AddWithValue("@territory", txtTerritory.Text)
        cmd.Parameters.AddWithValue("@usercd", CStr(Session("usercd")))
        cmd.Parameters.AddWithValue("@dtFirstPM", sFirstPM)
        cmd.Parameters.AddWithValue("@dtSecondPM", sSecondPM)
        cmd.Parameters.AddWithValue("@dtThirdPM", sThirdPM)
        cmd.Parameters.AddWithValue("@dtFourthPM", sFourthPM)

        ' Only the execution and the view refresh are guarded. Validation failures and
        ' custom-field failures have already returned before this point.
        Try
            cmd.CommandText = sSql
            RunCommand(cmd)

            If Session("insID") = "" Then
                ' LastInsertedId holds the auto-increment key MySQL assigned to the inserted row.
                ' Storing it switches the page to view mode for that card, and any later post
                ' becomes an update.
                Session("insID") = CStr(cmd.LastInsertedId)
            End If


            ShowPopupMessage("Record Successfully Saved!", "Saved!")

            EnableFields(False)
            ' Reloads from the database, so the form shows the values exactly as stored, including
            ' the '' and NULL conversions.
            ViewData()

            btnPost.Visible = False
            btnCancel.Visible = False

            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = True
            btnAddService.Visible = True

            lnkSearchCustomer.Style.Add("display", "none")
            lnkSearchItem.Style.Add("display", "none")
            ' Refreshes the service call list, because serial, customer or item may have changed.
            PopulateItems()
            btnEdit.Enabled = True
        Catch ex As Exception
            ' The exception text has its apostrophes stripped for the same JavaScript-quoting
            ' reason as the other popups.
            ShowPopupMessage("An issue occurred:" & Replace(ex.Message, "'", ""), "Not Saved! - Error")
        End Try

    End Sub


    ''' <summary>
    ''' Checks run in a fixed order and stop at the first empty required field, so at most one popup
    ''' is registered per post. Values are trimmed, so whitespace-only input counts as empty.
    ''' </summary>
    Function ValidateFields() As Boolean

        If Trim(txtItemcode.Text) = "" Then
            ShowPopupMessage("Please select an item.", "No Item Selected")
            Return False
        End If

        If Trim(txtItemName.Text) = "" Then
            ShowPopupMessage("Please enter an item name.", "No Item Selected")
            Return False
        End If

        If Trim(txtBpCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If

        If Trim(txtBPName.Text) = "" Then
            ShowPopupMessage("Please enter an customer name.", "No Customer Selected")
            Return False
        End If

        Return True
    End Function

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("EquipmentCardListForm.aspx")
    End Sub

    ''' <summary>
    ''' The link's CommandArgument must hold three parts separated by semicolons: id, item type and
    ''' BOM id. For "15;FG;3", every purchaseorderl line with bomID 3 for the session's transNo and
    ''' user is deleted. For "15;RM;0", only the line with polID 15 is deleted.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim sSql As String = ""
        Dim oBase As New BasePage

        Dim argument As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")
        Dim Id As String = argument(0)
        Dim itmtyp As String = argument(1)
        Dim bomId As String = argument(2)

        ' bomId is a string here, so VB converts it for the numeric comparison. A value that
        ' cannot be converted to a number throws.
        If (itmtyp = "FG") And (bomId > 0) Then
            sSql = "Delete From purchaseorderl" & _
                   " Where bomID=@bomID " & _
                   "      and transno=@transNo" & _
                   "      and usercd = @usercd "
            Using cmd As New MySqlCommand(sSql)
                cmd.Parameters.AddWithValue("@bomID", Trim(bomId))
                cmd.Parameters.AddWithValue("@transNo", CStr(Session("transNo")))
                cmd.Parameters.AddWithValue("@usercd", CStr(Session("usercd")))
                RunCommand(cmd)
            End Using
        Else
            sSql = "Delete From purchaseorderl " & _
                   "Where polID=@polID "

            Using cmd As New MySqlCommand(sSql)
                cmd.Parameters.AddWithValue("@polID", Trim(Id))
                RunCommand(cmd)
            End Using
        End If

        SaveSession()
        ' Redirecting to the same URL reloads the page as a fresh GET, so LoadData runs again and
        ' the grids reflect the deletion.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Private Function AddUDFParameter(ByVal cmd As MySqlCommand, ByVal value As String) As String
        Dim sParam As String = "@udf" & cmd.Parameters.Count
        cmd.Parameters.AddWithValue(sParam, value)
        Return sParam
    End Function

    ''' <summary>
    ''' Runs a non-query on its own connection instead of the shared helper, so that a command built
    ''' with MySqlCommand parameters can be executed. The Using block closes the connection even
    ''' when ExecuteNonQuery throws.
    ''' </summary>
    Private Sub RunCommand(ByVal cmd As MySqlCommand)
        Dim oBase As New BasePage
        Using conn As New MySqlConnection(oBase.GetConnection(Session("dbName")).ConnectionString)
            cmd.Connection = conn
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Calls a client-side AlertMessage function that the page markup must provide.
        ' Registrations with the same type and key "Alert" are accepted only once per response, so
        ' when several messages are registered in one postback only the first is shown.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    ''' <summary>
    ''' Clears insID so the next post inserts, then shows the form in the same editable state
    ''' LoadData uses for a new card.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        Session("insID") = ""
        InitializeSession()
        ClearFields()
        EnableFields(True)
        btnPost.Visible = True
        btnCancel.Visible = True

        btnPrint.Visible = False
        btnClose.Visible = False

        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnAddService.Visible = False

        lnkSearchCustomer.Style.Add("display", "inline")
        lnkSearchItem.Style.Add("display", "inline")

    End Sub

    ''' <summary>
    ''' Passes the card's identifiers to the service call page through session keys. Clearing callID
    ''' tells that page to start a new call.
    ''' </summary>
    Protected Sub btnAddService_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddService.Click
        Session("sSerialNo") = Trim(txtSerialNo.Text)
        Session("sItemCode") = Trim(txtItemcode.Text)

        Session("sItemName") = Trim(txtItemName.Text)
        Session("sBpCode") = Trim(txtBpCode.Text)
        Session("sBpName") = Trim(txtBPName.Text)
        Session("callID") = ""
        Response.Redirect("ServiceCallForm.aspx")
    End Sub

    ''' <summary>
    ''' insID is left unchanged, so the following post updates the current card rather than
    ''' inserting a new one.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        EnableFields(True)
        lnkSearchItem.Style.Add("display", "display")
        btnPost.Visible = True
        btnCancel.Visible = True

        btnPrint.Visible = False
        btnClose.Visible = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnAddService.Visible = True
    End Sub

    Sub InitializeSession()

    End Sub


    Sub GetSession()

    End Sub


    Sub SaveSession()

    End Sub

    ''' <summary>
    ''' Finds up to 20 active items whose name contains the search text or whose code matches it
    ''' exactly, sorted by name. A registered script then reopens the search popup, which the
    ''' postback would otherwise close.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dtItem As DataTable = New DataTable()
        Dim derp As BasePage = New BasePage()
        Dim sSql As String = ""
        sSql = "select itmnme," & _
                       "       itmcode " & _
                       "From Item i where (itmnme like CONCAT('%', @searchItem, '%')" & _
                       "        or itmcode = @searchItem)" & _
                       "    and ( (i.isactive = 1) ) " & _
                       "Order by itmnme " & _
                       " LIMIT 20 "

        db.AddParameter("@searchItem", Trim(txtSearchItem.Text))
        dtItem = db.GetDataSet(sSql, CommandType.Text, ConnectionState.Open).Tables(0)
        gvItemList.DataSource = dtItem
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Cell 0 is taken as the item code and cell 1 as the name, which depends on the grid's column
    ''' order. GridView encodes cell text, so HtmlDecode turns for example "&amp;amp;" back into
    ''' "&amp;".
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged

        Dim itemCode = gvItemList.SelectedRow.Cells(0).Text
        Dim itemName = gvItemList.SelectedRow.Cells(1).Text

        txtItemcode.Text = HttpUtility.HtmlDecode(itemCode)
        txtItemName.Text = HttpUtility.HtmlDecode(itemName)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "HidePop", "HideSearchItem();", True)
    End Sub

    ''' <summary>
    ''' The search runs through the searchCustomer stored procedure with the trimmed text. The
    ''' result is bound to the customer grid, and the popup is reopened after the postback.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dtCustomer As DataTable = New DataTable()
        Dim derp As BasePage = New BasePage()
        Dim sSql As String = ""

        db.AddParameter("@searchString", Trim(txtSearchCustomer.Text))
        dtCustomer = db.GetDataSet("searchCustomer", CommandType.StoredProcedure, ConnectionState.Open).Tables(0)

        gvCustomerList.DataSource = dtCustomer
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Copies the selected customer's code and name, then fills location and telephone from the
    ''' customer's ship-to address and mobile number. When no customer row is found, those two boxes
    ''' keep their current text.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged

        Dim customerCode = gvCustomerList.SelectedRow.Cells(0).Text

        Dim customerName = gvCustomerList.SelectedRow.Cells(1).Text

        txtBpCode.Text = HttpUtility.HtmlDecode(customerCode)
        txtBPName.Text = HttpUtility.HtmlDecode(customerName)

        Dim dtAddress As DataTable = New DataTable()
        Dim derp As BasePage = New BasePage()
        Dim sSql As String = ""

        sSql = "SELECT U_shipToAddress," & vbCrLf & _
               "                            mobileNo " & vbCrLf & _
               "                     FROM customer " & vbCrLf & _
               "                     WHERE `code` = @customerCode " & vbCrLf & _
               "                     LIMIT 1"

        db.AddParameter("@customerCode", customerCode)
        dtAddress = db.GetDataSet(sSql, CommandType.Text, ConnectionState.Open).Tables(0)

        If dtAddress.Rows.Count > 0 Then
            txtLocation.Text = dtAddress.Rows(0)("U_shipToAddress").ToString()
            txtTelephone.Text = dtAddress.Rows(0)("mobileNo").ToString()
        End If

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Lists service calls whose internal serial, customer code and item code all match the form's
    ''' trimmed values exactly.
    ''' </summary>
    Sub PopulateItems()
        Dim ds As New DataTable
        ' This local db is a BasePage and hides the class field, which is why the query below goes
        ' through Me.db.
        Dim db As New BasePage
        Dim sSql As String = ""

        sSql = "select p.callID, " & _
            "  p.dtAdded, " & _
            "  p.`subject`, " & _
            "  p.customerCode, " & _
            "  p.customerName, " & _
            "  p.contactCode, " & _
            "  p.manufSN, " & _
            "  p.internalSN, " & _
            "  p.contractID, " & _
            "  p.cntrctDate, " & _
            "  p.resolDate, " & _
            "  p.resolTime, " & _
            "  p.free_1, " & _
            "  p.free_2, " & _
            "  p.origin, " & _
            "  p.itemCode, " & _
            "  p.itemName, " & _
            "  p.itemGroup, " & _
            "  p.`status`, " & _
            "  p.priority, " & _
            "  p.callType, " & _
            "  p.problemTyp, " & _
            "  p.assignee, " & _
            "  p.descrption, " & _
            "  p.technician, " & _
            "  p.resolution, " & _
            "  p.isQueue, " & _
            "  p.Queue, " & _
            "  p.resolOnDate, " & _
            "  p.resolOnTime, " & _
            "  p.respByDate, " & _
            "  p.respByTime, " & _
            "  p.respOnDate, " & _
            "  p.respOnTime, " & _
            "  p.respAssign, " & _
            "  p.AssignDate, " & _
            "  p.AssignTime, " & _
            "  p.dtClosed, " & _
            "  p.closedByUser " & _
            "From servicecall p " & _
            "Left Join customer C on p.customerCode = C.code " & _
            "Where p.internalSN=@internalSN and p.customerCode=@customerCode and p.itemCode=@itemCode "

        Me.db.AddParameter("@internalSN", Trim(txtSerialNo.Text))
        Me.db.AddParameter("@customerCode", Trim(txtBpCode.Text))
        Me.db.AddParameter("@itemCode", Trim(txtItemcode.Text))
        ds = Me.db.GetDataSet(sSql, CommandType.Text, ConnectionState.Open).Tables(0)
        gvList.DataSource = ds
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' Dynamic controls have to be recreated on every request, postbacks included, during Init.
    ''' That lets view state and posted values bind to them before Load and the event handlers read
    ''' them. They are skipped when no database name is in session.
    ''' </summary>
    Public Sub pnlUDF_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub

    ''' <summary>
    ''' Builds one form-group div per active custom field, containing a label and either a textbox
    ''' or a dropdown. When no fields exist, the custom-field column is hidden and the main column
    ''' takes the full width.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim dt As New DataTable
        Dim sSql As String = ""

        dt = CustomFields(g_TableName)

        If dt.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style.Add("display", "none")
        Else
            Dim row As Object
            For Each row In dt.Rows

                Dim myDiv2 = New HtmlGenericControl("div")
                ' IDs are built from aliasID, so they stay the same between requests, which view
                ' state needs. They are the exact names ViewData, ClearFields, EnableFields and
                ' btnPost_Click look up.
                myDiv2.ID = "myDiv" & row("aliasID")
                myDiv2.Attributes.Add("class", "form-group")

                Dim lblUDF As New Label
                lblUDF.ID = "lblU_" & row("aliasID") & ""
                lblUDF.Text = row("descr")
                lblUDF.Attributes.Add("for", "txtU_" & row("aliasID"))
                myDiv2.Controls.Add(lblUDF)

                Select Case row("validationType")
                    Case "N"
                        Dim txtBox As New TextBox
                        txtBox.ID = "txtU_" & row("aliasID") & ""
                        txtBox.CssClass = "form-control"
                        txtBox.Text = ""

                        ' For textboxes the field's data type picks the HTML input type: number
                        ' for "N", and date or time for "D" depending on structureType (date when
                        ' structureType is anything else). Other data types get a plain
                        ' single-line box.
                        Select Case row("datatype")
                            Case "A"
                                txtBox.TextMode = TextBoxMode.SingleLine
                            Case "N"
                                txtBox.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        txtBox.Attributes.Add("type", "date")
                                    Case "T"
                                        txtBox.Attributes.Add("type", "time")
                                    Case Else
                                        txtBox.Attributes.Add("type", "date")
                                End Select
                        End Select
                        myDiv2.Controls.Add(txtBox)
                    Case "V"
                        Dim cboUDF As New DropDownList
                        cboUDF.ID = "cboU_" & row("aliasID")
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                        cboUDF.CssClass = "form-control"
                        ' Selecting index 0 requires the value list filled by PopulateDropDownUDF
                        ' to contain at least one item.
                        cboUDF.SelectedIndex = 0
                        myDiv2.Controls.Add(cboUDF)
                End Select

                pnlUDF.Controls.Add(myDiv2)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Returns the active custom-field definitions for one table from OUDF. Each call runs a fresh
    ''' query, so one request may read the definitions several times. The methods above depend on
    ''' the row order being the same in each read.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim dt As New DataTable
        Dim db As New BasePage
        Dim sSql As String = ""

        sSql = "Select " & _
               "  tableID, " & _
               "  fieldID, " & _
               "  aliasID, " & _
               "  descr, " & _
               "  datatype, " & _
               "  structureType, " & _
               "  typeSize, " & _
               "  validationType, " & _
               "  isActive, " & _
               "  notNull " & _
               "from OUDF " & _
               "Where isActive = 1 " & _
               "   and tableID = '" & tableID & "' "

        dt = db.GetSQLQuery(sSql, Session("dbName"))

        Return dt
    End Function

    ''' <summary>
    ''' Replaces the dropdown's items with the values defined in UDF1 for the given table and field,
    ''' ordered by indexID, using descr as the text and fldvalue as the value.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dtUDF As DataTable = New DataTable()
        Dim derp As BasePage = New BasePage()
        Dim sSql As String = ""

        sSql = "select fldvalue, " & _
               "       descr " & _
               "from UDF1 where tableID='" & tableID & "' " & _
               "   and fieldID = '" & fieldID & "' Order by indexID "

        dtUDF = derp.GetSQLQuery(sSql, Session("dbName"))

        cboUDF.Items.Clear()

        For Each dr As Object In dtUDF.Rows
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next
    End Sub

    ''' <summary>
    ''' Stores the template name shown in the link in session for the contract template page to use,
    ''' then opens that page in a new browser window through a registered script.
    ''' </summary>
    Public Sub RedirectToWarranty(sender As Object, e As EventArgs)
        Session("TmpltName") = lnkWarrantyTemplate.InnerText
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('/QPortal/Service/ContractTemplateForm.aspx','_blank')", True)

    End Sub
End Class
