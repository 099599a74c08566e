' Fills a sales order's header from a customer picked in a search grid and lists that customer's
' open sales quotations for copying. When a customer row is selected, it copies the row's values
' into the form, looks up defaults in the customer table, sets whether the copy-from button is
' enabled, and hides the search popup. Copy-from searches match the current customer code in the
' form against a partial transaction number and bind the hits to a grid shown in a popup. All
' queries run against the database named in Session("dbName").
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data
Imports System.Data.SqlClient
Imports BeldeTix.CloudLib
Imports System.Math
Imports MySql.Data.MySqlClient


Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim mCustomerCode As String
        Dim mCustomerName As String
        Dim mPaymentTerms As String
        Dim mCurrency As String

        ' Cells are read by position: 0 code, 1 name, 2 payment terms, 3 currency. Grid cell text
        ' is HTML-encoded, so the first three are decoded.
        mCustomerCode = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        mCustomerName = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        mPaymentTerms = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        mCurrency = gvCustomerList.SelectedRow.Cells(3).Text


        txtCustomerCode.Text = mCustomerCode
        txtCustomerName.Text = HttpUtility.HtmlDecode(mCustomerName)
        cboPaymentTerms.SelectedValue = mPaymentTerms
        cboCurrency.SelectedValue = mCurrency
        ' The exchange rate is editable only for a non-PHP currency while the Post button is
        ' visible. For example, USD with Post showing is enabled, while PHP is locked. Both
        ' branches reset the rate to 1.
        If mCurrency <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If
        PopulateDates(mPaymentTerms)
        PopulateShipToAddress(mCustomerCode)
        PopulateBillToAddress(mCustomerCode)

        Dim dtUsersDefault As New DataTable
        Dim clsBase As New BasePage
        Dim mquery As String = ""
        ' The IFNULL defaults turn a missing sales person into '0' and missing addresses into
        ' empty strings. The customer code is escaped before it is put into the string.
        mquery = "select ifnull(SlpCode,'0') as SlpCode, " & _
                       "       ifnull(currencyCode,'PHP') as currencyCode, " & _
                       "       ifnull(groupCode,'') as groupCode, " & _
                       "       IFNULL(U_ShipToAddress, '') AS ShipToAddress, " & _
                       "       IFNULL(U_BillToAddress, '') AS BillToAddress " & _
                       "From customer  where code = '" & MySqlHelper.EscapeString(Trim(mCustomerCode)) & "' "
        dtUsersDefault = clsBase.GetSQLQuery(mquery, Session("dbName"))

        ' Only the first row is applied. If no row comes back, the three dropdowns keep their
        ' current selections.
        For Each row In dtUsersDefault.Rows
            cbosalesPerson.SelectedValue = row("SlpCode")
            cboShipTo.SelectedValue = row("ShipToAddress")
            cboBillTo.SelectedValue = row("BillToAddress")
            Exit For
        Next

        ' A blank customer code or any existing line in gvList disables copying. Otherwise it is
        ' enabled.
        If Trim(mCustomerCode) <> "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
            Else
                btnCopyFrom.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
        End If


        PopulateChildBP()

        ' Client script that hides the customer search popup once the page renders.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    Public Sub PopulateDates(sPaymentTerms)
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim mquery As String = ""

        ' Only an empty or unparseable date is replaced with today's date in MM/dd/yyyy form. A
        ' valid date the user entered is kept.
        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If
    End Sub

    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", _
"ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Does the same as the search button, using whatever text is currently in the find box.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", _
"ShowCopyFrom();", True)
    End Sub

    Public Sub SearchOpenTrans(mTransNo As String)
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim mquery As String = ""

        ' Matches only this customer's Open quotations. The LIKE wraps the term in % on both
        ' sides, so "12" matches any number containing 12, and an empty term lists all of them.
        ' Results are newest first, with ties ordered by transNo descending. The customer name is
        ' returned as a constant column.
        mquery = "select transNo, " & _
                        "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                        "       '" & MySqlHelper.EscapeString(txtCustomerName.Text) & "' as customerName " & _
                    "From salesquotationh  where customerCode = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' " & _
                    "   and `status` = 'Open' " & _
                    "   and transNo like '%" & MySqlHelper.EscapeString(Trim(mTransNo).Replace("\", "\\")) & "%' Order by salesquotationh.transDate desc, transNo desc"

        dt = clsBase.GetSQLQuery(mquery, Session("dbName"))

        ' Rebinding replaces the previous results. An empty result leaves the grid with no rows.
        gvCopyFrom.DataSource = dt
        gvCopyFrom.DataBind()
    End Sub
End Class
