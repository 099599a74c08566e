' Code-behind for the customer details page that loads its dropdown lists from the session's
' database and then shows either an empty add-new form or an existing customer, depending on
' Session("code"). Init first checks the login and fills the master page labels. Load then
' prepares the database helper and reads the auto-code setting. On the first request only, Load
' fills every list and finally calls LoadData, so the lists already hold items when LoadData picks
' a price list. Contact-person and address lists are filtered by the same Session("code") that
' LoadData uses to pick the mode.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient


Partial Public Class CustomerForm
    Inherits System.Web.UI.Page


#Region "CONTROL FUNCTION"

    ''' <summary>
    ''' Returns an empty string for non-numeric input such as "abc"; otherwise the Q_FormatQty
    ''' session string is used as a composite format with the value as argument {0}.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim strDisp As String = ""
        If IsNumeric(iValue) Then
            strDisp = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return strDisp
    End Function

    ''' <summary>
    ''' Works the same way as DisplayQty, but uses the Q_FormatPrice session format string.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As String) As String
        Dim strDisp As String = ""
        If IsNumeric(iValue) Then
            strDisp = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        Return strDisp
    End Function
    ''' <summary>
    ''' Formats the value with the Q_FormatPercent session string, which must refer to argument {0}.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim strDisp As String = ""
        If IsNumeric(iValue) Then
            strDisp = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        Return strDisp
    End Function

#End Region
    ''##Events

    Private Sub CustomerForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        'Page Title
        Call InitiatePageDisplay("Customer Details")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim BasePage As New BasePage
        ' The helper is set up on every request, including postbacks, so the other handlers can
        ' use db.
        db.CreateDBObjects(BasePage.GetConnection(Session("dbname")).ConnectionString, VBDBHelper.VBDBHelper.DbProviders.MySQL)
        If Session("Q_CustomerCodeAutoIncrement") = "Y" Then
            IsAutoGenerateCode = True
        Else
            IsAutoGenerateCode = False
        End If

        ' The lists are filled only on the first request, so a postback does not clear them and
        ' drop the user's choices.
        If Not IsPostBack Then
            Call PopulateCity()
            Call PopulatePayentTerms()
            Call PopulateCurrency()
            ' The tax codes are filtered by the tax status chosen at this moment, so on first load
            ' that is the default status item.
            Call PopulateTaxGroup()
            Call PopulatePriceList()
            Call PopulateSalesEmployee()
            Call PopulateTerritory()
            Call PopulateBPGroup()
            Call PopulateContactPerson()

            ' "S" fills the ship-to list; any other value fills the bill-to list.
            Call PopulateCustomerAddress("S")
            Call PopulateCustomerAddress("B")
            Call PopulateWitholdingTax()
            ' LoadData must run after the populate calls, because it selects items by index in
            ' lists that are already filled.
            Call LoadData()
        End If
    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("CustomerListForm.aspx")
    End Sub

    ''##Subs
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        'check user_login
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        ' Each master label is looked up by its ID; if the master page lacks one, setting Text
        ' throws.
        Dim lbl As New Label
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")

        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle


    End Sub

    Public Sub LoadData()
        ' In VB, a missing session value compares equal to "", so having no code also opens the
        ' add-new view.
        If Session("code") = "" Then
            'default view condition (ADD NEW)
            Call ClearFields()

            Call EnableFields(True)

            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

            ' This selects the second price list entry, so the list needs at least two items or an
            ' exception is thrown.
            cboPriceList.SelectedIndex = 1


        Else
            Call EnableFields(False)
            txtCode.Text = Session("code")

            ' The code field is locked because it identifies the record that is being viewed.
            txtCode.Enabled = False
            Call ViewData()

            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True

        End If


    End Sub

    Public Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        strSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        cboPaymentTerms.Items.Clear()
        ' The placeholder has the value "", so a form with no payment terms chosen posts an empty
        ' value.
        cboPaymentTerms.Items.Add(New ListItem("Select Payment Terms", ""))
        For Each row In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next

    End Sub

    Public Sub PopulateSalesEmployee()
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        ' The query leaves out negative codes, so the "-1" placeholder below cannot clash with a
        ' real employee.
        strSQL = "select sempCd, sempnm from salesEmp where inactive=0 and sempCd >=0 Order by sempCd "

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        cboSalesPerson.Items.Clear()
        cboSalesPerson.Items.Add(New ListItem("No Sales Employee", "-1"))
        For Each row In dt.Rows
            cboSalesPerson.Items.Add(New ListItem(row("sempnm"), row("sempCd")))
        Next


    End Sub

    Public Sub PopulateTerritory()
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        ' Territories are ordered by description, not by ID, and "-1" again means none.
        strSQL = "select territryID, descript from territories where isactive=1 and territryID >=0 Order by descript "

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        cboTerritory.Items.Clear()
        cboTerritory.Items.Add(New ListItem("No Territory", "-1"))
        For Each row In dt.Rows
            cboTerritory.Items.Add(New ListItem(row("descript"), row("territryID")))
        Next


    End Sub

    Public Sub PopulateBPGroup()
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        ' This list has no placeholder and no active filter, so the first group returned is
        ' selected by default.
        strSQL = "select groupCode,GroupName from customergroup;"

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        cboBPGroup.Items.Clear()
        For Each row In dt.Rows
            cboBPGroup.Items.Add(New ListItem(row("GroupName"), row("groupCode")))
        Next


    End Sub

    Public Sub PopulateContactPerson()
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        ' When no customer code is set, the value becomes "" and the query looks for contacts with
        ' an empty customer code.
        strSQL = "select name from customercontact where customercode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("code"))) & "' and isactive = 1 "

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        cboContactPerson.Items.Clear()
        cboContactPerson.Items.Add(New ListItem("--Select--", ""))
        For Each row In dt.Rows
            cboContactPerson.Items.Add(New ListItem(row("name"), row("name")))
        Next

    End Sub

    Public Sub PopulateCustomerAddress(ByVal AdresType As String)
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        ' Both values are escaped before they are joined into the SQL string.
        strSQL = "select address from customeraddress where cardcode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("code"))) & "' and adrestype = '" & MySqlHelper.EscapeString(Convert.ToString(AdresType)) & "'"

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        If AdresType = "S" Then
            cboShipTo.Items.Clear()
            cboShipTo.Items.Add(New ListItem("--Select--", ""))
            For Each row In dt.Rows
                cboShipTo.Items.Add(New ListItem(row("address"), row("address")))
            Next
        Else
            cboBillTo.Items.Clear()
            cboBillTo.Items.Add(New ListItem("--Select--", ""))
            For Each row In dt.Rows
                cboBillTo.Items.Add(New ListItem(row("address"), row("address")))
            Next
        End If


    End Sub

    Public Sub PopulateWitholdingTax()


        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        ' Items show the tax name but post back the WTcode.
        strSQL = "select WTcode,WTName from withholdingtax where isActive = 1;"

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        cboWTax.Items.Clear()
        cboWTax.Items.Add(New ListItem("--Select--", ""))
        For Each row In dt.Rows
            cboWTax.Items.Add(New ListItem(row("WTName"), row("WTcode")))
        Next


    End Sub

    Public Sub PopulateTaxGroup()
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSQL As String = ""
        Dim strwhere As String = ""
        ' Status "L" lists only tax groups with a positive rate; any other status, including none,
        ' lists only zero-rate groups, e.g. "L" gives " AND rate > 0 ".
        If cboTaxStatus.SelectedValue = "L" Then
            strwhere = " AND rate > 0 "
        Else
            strwhere = " AND rate = 0"
        End If
        ' Only active groups in category 'O' are listed, sorted by code.
        strSQL = "select code from TaxGroup where isactive=1 and category='O' " & strwhere & " Order by code "

        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))
        cboTaxGroupCode.Items.Clear()
        cboTaxGroupCode.Items.Add(New ListItem("Select Tax Code", ""))
        For Each row In dt.Rows
            cboTaxGroupCode.Items.Add(New ListItem(row("code"), row("code")))
        Next

    End Sub


End Class
