''' <summary>
''' Lists the tables that can carry user-defined fields, grouped by category, together with the
''' active fields already defined on each. PopulateList reads the active rows of oudf once, then
''' walks the fixed UDFTables array. For each table it adds a row linking to UDFMgmtForm.aspx to add
''' a field, followed by one row per matching field that links to the same form with the field's
''' alias. The grid is built only on the first load.
''' </summary>
Public Class UDFMgmtTblListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Declared here rather than in a designer file; PopulateList binds it.
    ''' </summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView

    ' The tables whose forms show user-defined fields (their CustomFields calls): category, table, name.
    Private Shared ReadOnly UDFTables As String(,) = {
        {"Sales", "salesquotationh", "Sales Quotation"}, {"Sales", "salesquotationl", "Sales Quotation Lines"},
        {"Sales", "salesorderh", "Sales Order"}, {"Sales", "salesorderl", "Sales Order Lines"},
        {"Sales", "deliveryh", "Delivery"}, {"Sales", "deliveryl", "Delivery Lines"},
        {"Sales", "invoiceh", "A/R Invoice"}, {"Sales", "invoicel", "A/R Invoice Lines"},
        {"Sales", "ardownpaymentinvoiceh", "A/R Down Payment Invoice"}, {"Sales", "ardownpaymentinvoicel", "A/R Down Payment Invoice Lines"},
        {"Sales", "arcreditmemoh", "A/R Credit Memo"}, {"Sales", "arcreditmemol", "A/R Credit Memo Lines"},
        {"Sales", "returnh", "Sales Return"}, {"Sales", "returnl", "Sales Return Lines"},
        {"Purchasing", "purchaserequesth", "Purchase Request"}, {"Purchasing", "purchaserequestl", "Purchase Request Lines"},
        {"Purchasing", "purchasequotationh", "Purchase Quotation"}, {"Purchasing", "purchasequotationl", "Purchase Quotation Lines"},
        {"Purchasing", "purchaseorderh", "Purchase Order"}, {"Purchasing", "purchaseorderl", "Purchase Order Lines"},
        {"Purchasing", "apinvoiceh", "A/P Invoice"}, {"Purchasing", "apinvoicel", "A/P Invoice Lines"},
        {"Purchasing", "apcreditmemoh", "A/P Credit Memo"}, {"Purchasing", "apcreditmemol", "A/P Credit Memo Lines"},
        {"Inventory", "gissueh", "Goods Issue"}, {"Inventory", "gissuel", "Goods Issue Lines"},
        {"Inventory", "greceipth", "Goods Receipt"}, {"Inventory", "greceiptl", "Goods Receipt Lines"},
        {"Financials", "jeh", "Journal Entry"}, {"Financials", "jel", "Journal Entry Lines"},
        {"Financials", "paymentterms", "Payment Terms"}, {"Financials", "othertenders", "Other Tenders"},
        {"Master Data", "customer", "Customers"}, {"Master Data", "item", "Items"}, {"Master Data", "itemgroup", "Item Groups"},
        {"Master Data", "warehouse", "Warehouses"}, {"Master Data", "department", "Departments"}, {"Master Data", "salesemp", "Sales Persons"},
        {"Service", "equipmentcard", "Equipment Cards"}, {"Service", "servicecall", "Service Call"}, {"Service", "serviceiteneraryh", "Service Itinerary"},
        {"Service", "serviceteamh", "Service Teams"}, {"Service", "servicevehicle", "Service Vehicles"}, {"Service", "pmseth", "PM Sets"}}

    Private Sub UDFMgmtTblListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("User-Defined Fields")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a user code in session the request goes to the login page. Otherwise the master
        ' page labels show the user, branch, department and title.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim lblMainHeader As New Label
        lblMainHeader = Page.Master.FindControl("lblName")
        lblMainHeader.Text = Session("usernm")
        lblMainHeader = Page.Master.FindControl("lblBranch")
        lblMainHeader.Text = Session("brnme")
        lblMainHeader = Page.Master.FindControl("lblDepartment")
        lblMainHeader.Text = Session("departmentName")
        lblMainHeader = Page.Master.FindControl("lblModule")
        lblMainHeader.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then PopulateList()
    End Sub

    ' One row per table with a link that adds a field to it, then a row per active field that opens it.
    Sub PopulateList()
        Dim iBase As New BasePage
        ' tableID is lowered in SQL so it can be matched against the lowercase names in UDFTables.
        ' Only active fields are read, ordered by fieldID.
        Dim fields As DataTable = iBase.GetSQLQuery("select lower(tableID) tableID, aliasID, descr from oudf where isActive = 1 order by fieldID", Session("dbName"))
        Dim dt As New DataTable
        For Each col In New String() {"ctgid", "subctgid", "tableid", "field", "url"}
            dt.Columns.Add(col)
        Next

        ' Row order follows UDFTables: each table's add row comes first, then its fields.
        For i = 0 To UDFTables.GetUpperBound(0)
            ' For the Sales Order entry this gives
            ' UDFMgmtForm.aspx?tableid=salesorderh&ctgid=Sales&subctgid=Sales+Order, because
            ' UrlEncode turns the space into a plus.
            Dim link = "UDFMgmtForm.aspx?tableid=" & HttpUtility.UrlEncode(UDFTables(i, 1)) & "&ctgid=" & HttpUtility.UrlEncode(UDFTables(i, 0)) & "&subctgid=" & HttpUtility.UrlEncode(UDFTables(i, 2))
            dt.Rows.Add(UDFTables(i, 0), UDFTables(i, 2), UDFTables(i, 1), "Add New Field", link)
            ' A field whose table is not in UDFTables never appears. A table with no active field
            ' gets only its add row.
            For Each row As DataRow In fields.Select("tableID = '" & UDFTables(i, 1) & "'")
                ' The text is HTML-encoded and shows the alias with a U_ prefix. With aliasID
                ' Color and descr Colour it reads "U_Color - Colour", and the link gains
                ' &AliasID=Color.
                dt.Rows.Add(UDFTables(i, 0), UDFTables(i, 2), UDFTables(i, 1), HttpUtility.HtmlEncode("U_" & row("aliasID") & " - " & row("descr")), link & "&AliasID=" & HttpUtility.UrlEncode(CStr(row("aliasID"))))
            Next
        Next
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub
End Class
