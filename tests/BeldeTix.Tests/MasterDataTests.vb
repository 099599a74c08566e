Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Master data from the Master Data menu: customers with their addresses and contacts, vendors, items,
''' item groups, units of measure, warehouses, branches, the company profile, departments, sales persons,
''' price lists and item prices, POS payment types and the simple jewelry lookups.
''' </summary>
Public Class MasterDataTests

#Region "Helpers"
    ''' <summary>
    ''' Every test gets its browser through here, so each one acts as the manager user, and each
    ''' call builds a new Browser, so tests do not share a page.
    ''' </summary>
    Private Shared Function Manager() As Browser
        Dim b As New Browser
        b.Login("manager", "manager")
        Return b
    End Function

    ''' <summary>The script message of a page that answers through the master's AlertMessage.</summary>
    Private Shared Function Alert(b As Browser) As String
        ' The pattern finds a call to AlertMessage with two string arguments, each in single or
        ' double quotes with no quote of the same kind inside, split by a comma and optional
        ' spaces. Only the first such call counts, and both literals are returned with their
        ' quotes. For example, AlertMessage('Saved', 'Record Successfully Updated!') gives
        ' "'Saved' 'Record Successfully Updated!'". That is why callers use Assert.Contains and
        ' not Equal.
        Dim m = Regex.Match(b.Html, "AlertMessage\(('[^']*'|""[^""]*"")\s*,\s*('[^']*'|""[^""]*"")\)")
        ' A page with no matching call gives an empty string, so a Contains check fails instead of
        ' throwing.
        Return If(m.Success, m.Groups(1).Value & " " & m.Groups(2).Value, "")
    End Function

    ''' <summary>What a customer or vendor needs on its form: currency, payment terms, output and input tax
    ''' codes, a sales person, a price list, a customer group and a GL account.</summary>
    Private Class Setup
        ''' <summary>
        ''' Field initializers run at the start of New, before the inserts in its body, so every
        ''' code is already set when the rows are written.
        ''' </summary>
        Public Currency As String = Code("C")
        Public Terms As String = Code("T")
        Public OutputTax As String = Code("O")
        Public InputTax As String = Code("I")
        Public SalesPerson As String = Code("S")
        ''' <summary>
        ''' PriceList has no initializer because its id only exists once the price list row has been
        ''' inserted, which happens in the constructor.
        ''' </summary>
        Public PriceList As String
        Public Group As String = Code("G")
        Public Account As String = Code("A")

        Public Sub New()
            ' The same parameter fills both code and name, so the currency's display text is its
            ' code.
            Db.Execute("insert into currencies (currencyCode, currencyName, isactive) values (@p0, @p0, 1)", Currency)
            Db.Execute("insert into paymentterms (paymentTypeCode, isactive) values (@p0, 1)", Terms)
            ' One statement writes two tax groups, both at rate 12: category 'O' is the output tax
            ' used on customers and category 'I' is the input tax used on vendors.
            Db.Execute("insert into taxgroup (code, name, category, rate, isactive) values (@p0, @p0, 'O', 12, 1), (@p1, @p1, 'I', 12, 1)", OutputTax, InputTax)
            ' The sales person sits in branch '000', the same branch code the sales person and
            ' price tests post.
            Db.Execute("insert into salesemp (sempcd, sempnm, brcode, inactive) values (@p0, @p0, '000', 0)", SalesPerson)
            ' The list name is "PL" plus the group code, so other tests can rebuild it from Group
            ' alone, as the payment type and price tests do.
            Db.Execute("insert into pricelist (listname, isactive) values (@p0, 1)", "PL" & Group)
            ' The generated id is read back by name and kept as text because form fields are
            ' posted as strings; callers that compare it with a database value convert both sides
            ' to Integer.
            PriceList = CStr(Db.Scalar("select id from pricelist where listname=@p0", "PL" & Group))
            Db.Execute("insert into customergroup (groupCode, groupname, isactive) values (@p0, @p0, 1)", Group)
            ' The account is postable ('Y'), and the customer test posts it as the customer's GL
            ' cash account.
            Db.Execute("insert into oact (acctCode, acctName, Postable, validFor) values (@p0, @p1, 'Y', 'N')", Account, "Receivable " & Account)
        End Sub

        ''' <summary>
        ''' The fields returned here pass the customer form's mandatory checks, including the
        ''' contact number and sales person that the mandatory-fields test leaves out. Callers add
        ''' the code or extra fields to the same dictionary before posting.
        ''' </summary>
        Public Function Customer(name As String) As Dictionary(Of String, String)
            Return Fields("txtName", name, "txtMobileNo", "0917", "txtCreditLimit", "5000", "txtCommitment", "0",
                          "cboPaymentTerms", Terms, "cboCurrency", Currency, "cboTaxGroupCode", OutputTax,
                          "cboSalesPerson", SalesPerson, "cboPriceList", PriceList, "cboBPGroup", Group)
        End Function
    End Class

    ''' <summary>
    ''' The customer is written directly with currency 'PHP', without going through the form, so
    ''' tests that only need an existing customer skip the Setup rows. The consolidating-partner
    ''' test passes 1 for the mother BP flag.
    ''' </summary>
    Private Shared Function NewCustomer(Optional motherBP As Integer = 0) As String
        Dim c = Code("CU")
        ' The name is "Customer " plus the code; tests that check a name unchanged or shown by
        ' name rebuild it the same way.
        Db.Execute("insert into customer (code, customerName, isActive, isMotherBP, currencyCode, dtAdded) values (@p0, @p1, 1, @p2, 'PHP', now())", c, "Customer " & c, motherBP)
        Return c
    End Function
#End Region

#Region "Customers"
    <Fact>
    Public Sub CustomerIsCreatedWithAGeneratedCodeEditedFoundAndDeleted()
        Dim s As New Setup
        Dim b = Manager()
        b.Get("CustomerListForm.aspx")
        b.Click("btnNew")
        Dim name = "CUSTOMER " & Code("")
        ' Generate is posted together with the name, and the new code is then read from the page's
        ' code box.
        b.Click("btnGenerate", Fields("txtName", name))
        Dim c = b.Text("txtCode")
        ' The generated code must be "C-000-" followed by exactly six digits, for example
        ' C-000-000042.
        Assert.Matches("^C-000-\d{6}$", c)
        Dim f = s.Customer(name)
        f("txtGLCash") = s.Account
        ' The backslash checks that the value reaches the street column and comes back unchanged;
        ' the edit below does the same with a second backslash value.
        f("txtSreet") = "Unit 5\B"
        b.Click("btnSave", f)
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        Dim row = Db.Table("select * from customer where code=@p0", c).Rows(0)
        Assert.Equal(name, row("customerName"))
        Assert.Equal("Unit 5\B", row("street"))
        ' Both sides are converted to Integer, so the check does not depend on the type of the
        ' listnum column.
        Assert.Equal(CInt(s.PriceList), CInt(row("listnum")))
        Assert.Equal(s.Terms, row("paymentTerms"))
        Assert.Equal(s.Group, row("U_BPGroup"))
        Assert.Equal(s.Account, row("GLAcnt"))
        Assert.Equal(s.OutputTax, row("ECVatGroup"))

        ' Only the changed fields are posted after Edit; the asserts that follow check that the
        ' credit limit and street both took effect.
        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtName", name & " II", "txtCreditLimit", "7500", "txtSreet", "Unit 6\C"))
        Assert.Equal(7500D, CDec(Db.Scalar("select creditLimit from customer where code=@p0", c)))
        Assert.Equal("Unit 6\C", Db.Scalar("select street from customer where code=@p0", c))

        ' Going back through the customer list by code shows the renamed customer is still found
        ' under its generated code.
        Find(b, "CustomerListForm.aspx", c)
        Assert.Equal(name & " II", b.Text("txtName"))
        b.Click("btnRecon")
        ' The query string t=c marks the customer side of reconciliation; the vendor test expects
        ' t=v.
        Assert.EndsWith("/Banking/Reconciliation.aspx?t=c", b.Url)

        Find(b, "CustomerListForm.aspx", c)
        b.Click("btnDelete")
        ' Deleting returns to the list and only clears isActive, so the row still exists for the
        ' next query.
        Assert.EndsWith("/CustomerListForm.aspx", b.Url)
        Assert.Equal(0, CInt(Db.Scalar("select isActive from customer where code=@p0", c)))
        b.Click("btnSearch", Fields("txtSearch", c))
        ' Wrapping the code in > and < matches it only as an element's whole text, such as a grid
        ' cell, so the search box echoing the code in its value attribute does not fail the check.
        Assert.DoesNotContain(">" & c & "<", b.Html)
    End Sub

    <Fact>
    Public Sub CustomerAddressTakesRegionAndZipFromTheCityAndBecomesTheDefaultBillTo()
        Dim c = NewCustomer()
        Dim city = Code("CT")
        ' The city row carries region code "R" plus the city code, which the address form is
        ' expected to copy into its state box.
        Db.Execute("insert into city (cityCode, cityName, isActive, provinceCode, ProvinceName, RegionCode, RegionName) values (@p0, @p1, 1, 'PV', 'Province', @p2, 'Region')", city, "Town " & city, "R" & city)
        ' The zip row ties zipcode 4321 to the same city, so choosing the city is enough to fill
        ' the zip box.
        Db.Execute("insert into zip (cityCode, name, zipcode, zipid) values (@p0, 'Centre', '4321', 999)", city)
        Dim b = Manager()
        ' Both page methods are called by a name prefix with a count of 10; the JSON is built by
        ' hand, with doubled quotes standing for the quotes inside it.
        Assert.Contains(city, b.Json("CustomerAddressForm.aspx/SearchCityAddress", "{""prefixText"":""Town " & city & """,""count"":10}"))
        Assert.Contains(city, b.Json("CustomerForm.aspx/SearchCity", "{""prefixText"":""Town " & city & """,""count"":10}"))

        Find(b, "CustomerListForm.aspx", c)
        b.Click("lnkBillTo")
        Assert.EndsWith("/CustomerAddressListForm.aspx", b.Url)
        b.Click("btnNew")
        ' The postback on cboCity copies the dropdown's own change: the region and zip are filled
        ' in from the city, and block, street and city text are posted with it.
        b.PostBack("cboCity", "", Fields("cboCity", city, "txtBlock", "Blk 7", "txtStreet", "Rizal St", "txtCity", "Town"))
        Assert.Equal("R" & city, b.Text("txtState"))
        Assert.Equal("4321", b.Text("txtZipcode"))
        ' Only the country is added at save time; the other fields come from the page as the city
        ' postback left it.
        b.Click("btnSave", Fields("txtCountry", "PH"))
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        ' the address is composed from block, street and city as the city is picked
        Dim row = Db.Table("select * from customeraddress where cardcode=@p0", c).Rows(0)
        ' For example, block "Blk 7", street "Rizal St" and city text "Town" give the stored
        ' address "Blk 7, Rizal St, Town".
        Assert.Equal("Blk 7, Rizal St, Town", row("address"))
        Assert.Equal("4321", row("zipcode"))
        ' 'B' is the bill-to type, because the form was opened from the customer's bill-to link.
        Assert.Equal("B", row("adrestype"))
        ' The first bill-to address is also copied onto the customer as its default bill-to
        ' address.
        Assert.Equal("Blk 7, Rizal St, Town", Db.Scalar("select U_BillToAddress from customer where code=@p0", c))

        ' a second bill-to address leaves the default alone
        b.Click("btnAddNew")
        ' The second address is typed directly, so it differs from the first and can be told apart
        ' in the list.
        b.Click("btnSave", Fields("txtAddress", "Second Street", "txtCountry", "PH"))
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from customeraddress where cardcode=@p0", c)))
        ' Two rows now exist, but the customer's default still holds the first address.
        Assert.Equal("Blk 7, Rizal St, Town", Db.Scalar("select U_BillToAddress from customer where code=@p0", c))

        b.Click("btnCancel")
        Assert.Contains(">Second Street<", b.Html)
        b.Click("btnBack")
        ' Back on the customer form, the bill-to dropdown must still have the first address
        ' selected.
        Assert.Contains("<option selected=""selected"" value=""Blk 7, Rizal St, Town"">", b.Html)
    End Sub

    <Fact>
    Public Sub CustomerAddressOpenedFromTheListKeepsItsType()
        Dim c = NewCustomer()
        ' The bill-to address is inserted directly with type 'B', so only the type handling is
        ' under test.
        Db.Execute("insert into customeraddress (CardCode, AdresType, Address, Country) values (@p0, 'B', @p1, 'PH')", c, "Bill " & c)
        Dim b = Manager()
        Find(b, "CustomerListForm.aspx", c)
        ' a new ship-to address is started and given up
        b.Click("lnkShipTo")
        b.Click("btnNew")
        b.Click("btnCancel")
        b.Click("btnBack")
        b.Click("lnkBillTo")
        OpenRow(b, "Bill " & c)
        b.Click("btnEdit")
        ' Saving without changes must not take on the abandoned ship-to type; the query below
        ' checks that the row keeps 'B'.
        b.Click("btnSave")
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        Assert.Equal("B", Db.Scalar("select AdresType from customeraddress where CardCode=@p0", c))
    End Sub

    <Fact>
    Public Sub CustomerAddressEditLeavesTheSameAddressOfTheOtherType()
        Dim c = NewCustomer()
        ' The two rows share one address text and differ only by type, one bill-to and one
        ' ship-to.
        Db.Execute("insert into customeraddress (CardCode, AdresType, Address, Country) values (@p0, 'B', @p1, 'PH'), (@p0, 'S', @p1, 'PH')", c, "Twin " & c)
        Dim b = Manager()
        Find(b, "CustomerListForm.aspx", c)
        b.Click("lnkShipTo")
        ' The row is opened from the ship-to list, so the save below must change only the 'S' row.
        OpenRow(b, "Twin " & c)
        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtStreet", "Elm St"))
        Assert.Equal("Elm St", Db.Scalar("select street from customeraddress where CardCode=@p0 and AdresType='S'", c))
        ' ifnull turns a missing or null street into an empty string; the bill-to twin must keep
        ' its empty street, and the count below shows no extra bill-to row was created.
        Assert.Equal("", CStr(Db.Scalar("select ifnull(max(street),'') from customeraddress where CardCode=@p0 and AdresType='B'", c)))
        Assert.Equal(1L, CLng(Db.Scalar("select count(*) from customeraddress where CardCode=@p0 and AdresType='B'", c)))
    End Sub

    <Fact>
    Public Sub CustomerAddressNeedsACountry()
        Dim c = NewCustomer()
        Dim b = Manager()
        Find(b, "CustomerListForm.aspx", c)
        b.Click("lnkShipTo")
        b.Click("btnNew")
        ' No country is posted, so the save is refused and the query below finds no address for
        ' the customer.
        b.Click("btnSave", Fields("txtAddress", "No Country"))
        Assert.Equal("No Country", b.Text("lblMessagePopupHeading"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from customeraddress where cardcode=@p0", c)))
    End Sub

    <Fact>
    Public Sub CustomerContactIsListedAndOfferedOnTheCustomer()
        Dim c = NewCustomer()
        Dim b = Manager()
        Find(b, "CustomerListForm.aspx", c)
        b.Click("lnkCustomerContact")
        Assert.EndsWith("/CustomerContactListForm.aspx", b.Url)
        b.Click("btnNew")
        ' The contact is saved from the customer's contact list, so it is linked to customer c;
        ' the query below checks both the contact id and the customer code.
        b.Click("btnSave", Fields("txtName", "Maria Santos", "txtPosition", "Buyer", "txtTelNo", "555-0101"))
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        Dim id = b.Text("txtCode")
        Assert.Equal("Maria Santos", Db.Scalar("select name from customercontact where contactid=@p0 and customerCode=@p1", id, c))

        b.Click("btnCancel")
        Assert.Contains(">Maria Santos<", b.Html)
        OpenRow(b, id)
        ' Deleting a contact only clears isactive, and the row stays.
        b.Click("btnDelete")
        Assert.Equal(0, CInt(Db.Scalar("select isactive from customercontact where contactid=@p0", id)))
        b.Click("btnNew")
        b.Click("btnSave", Fields("txtName", "Jose Reyes"))
        b.Click("btnCancel")
        b.Click("btnBack")
        ' Back on the customer form, the contact dropdown offers the active contact, and the
        ' deleted one must not appear anywhere on the page.
        Assert.Contains("<option value=""Jose Reyes"">", b.Html)
        Assert.DoesNotContain("Maria Santos", b.Html)
    End Sub

    <Fact>
    Public Sub CustomerNeedsItsMandatoryFields()
        Dim b = Manager()
        b.Get("CustomerListForm.aspx")
        b.Click("btnNew")
        Dim c = Code("CU")
        ' Only code and name are posted, so the save reports every missing mandatory field, and no
        ' customer row is written under that code.
        b.Click("btnSave", Fields("txtCode", c, "txtName", "Incomplete"))
        Assert.Equal("Mandatory Fields Error", b.Text("lblMessagePopupHeading"))
        Assert.Contains("Contact Number is a mandatory field.", b.Text("lblMessagePopupText"))
        Assert.Contains("Sales Person is a mandatory field.", b.Text("lblMessagePopupText"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from customer where code=@p0", c)))
    End Sub

    <Fact>
    Public Sub CustomerCodeMustBeNew()
        Dim s As New Setup
        Dim c = NewCustomer()
        Dim b = Manager()
        b.Get("CustomerListForm.aspx")
        b.Click("btnNew")
        Dim f = s.Customer("Duplicate")
        ' The code of an existing customer is reused; the save is refused, and the existing
        ' customer keeps its original name.
        f("txtCode") = c
        b.Click("btnSave", f)
        Assert.Equal("Code already exists", b.Text("lblMessagePopupText"))
        Assert.Equal("Customer " & c, Db.Scalar("select customerName from customer where code=@p0", c))
    End Sub

    <Fact>
    Public Sub ConsolidatingBusinessPartnerIsKeptByCodeAndShownByName()
        Dim s As New Setup
        Dim parent = NewCustomer(1)
        Dim b = Manager()
        b.Get("CustomerListForm.aspx")
        b.Click("btnNew")
        ' The search fills gvCustomerList with the parent customer, and Select$0 picks its first
        ' row.
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", parent))
        b.PostBack("gvCustomerList", "Select$0")
        Dim c = Code("CU")
        Dim f = s.Customer("Branch Of " & parent)
        f("txtCode") = c
        b.Click("btnSave", f)
        ' The consolidating partner is stored by its code in fathercard, while the form shows that
        ' customer's name.
        Assert.Equal(parent, Db.Scalar("select fathercard from customer where code=@p0", c))
        Assert.Equal("Customer " & parent, b.Text("txtConsolidatingBP"))
    End Sub

    <Fact>
    Public Sub CustomerUserDefinedFieldIsSavedAndShown()
        Dim s As New Setup
        Dim aliasId = Code("T")
        ' The user-defined column is added first and then registered in oudf as a 50-character
        ' alphanumeric field, so the customer form shows a txtU_ box for it.
        Db.Execute("alter table customer add column U_" & aliasId & " varchar(50) null")
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values ('customer', 0, @p0, @p1, 'A', 'R', '50', 'N', 1)", aliasId, "Tag " & aliasId)
        Try
            Dim b = Manager()
            b.Get("CustomerListForm.aspx")
            b.Click("btnNew")
            Dim c = Code("CU")
            Dim f = s.Customer("With UDF")
            f("txtCode") = c
            f("txtU_" & aliasId) = "gold member"
            b.Click("btnSave", f)
            Assert.Equal("gold member", b.Text("txtU_" & aliasId))
            b.Click("btnEdit")
            ' The edit value contains a backslash, to check that it reaches the column unchanged.
            b.Click("btnSave", Fields("txtU_" & aliasId, "silver\member"))
            Assert.Equal("silver\member", Db.Scalar("select U_" & aliasId & " from customer where code=@p0", c))
        Finally
            ' The Finally block removes the oudf row and then the column, so the schema returns to
            ' its earlier shape even when an assert fails.
            Db.Execute("delete from oudf where aliasID=@p0", aliasId)
            Db.Execute("alter table customer drop column U_" & aliasId)
        End Try
    End Sub

    <Fact>
    Public Sub CustomerListPrintsAsPdf()
        NewCustomer()
        Dim b = Manager()
        b.Get("CustomerListForm.aspx")
        ' Print on the list comes first, and the report form is fetched afterwards. The fetch must
        ' end on the display page with a body that starts with the "%PDF" marker of a PDF file.
        b.Click("btnPrint")
        b.Get("Reports/CustomerVendorListReportForm.aspx")
        Assert.EndsWith("/Reports/DisplayPrintForm.aspx", b.Url)
        Assert.StartsWith("%PDF", b.Html)
    End Sub
#End Region

#Region "Vendors"
    <Fact>
    Public Sub VendorIsCreatedWithAGeneratedCodeEditedPrintedAndDeleted()
        Dim s As New Setup
        Dim b = Manager()
        b.Get("Maintenance/VendorListForm.aspx")
        b.Click("btnNew")
        ' Generate is posted with no other fields, and the vendor code is read back from the page.
        b.Click("btnGenerate")
        Dim v = b.Text("txtCode")
        ' Vendor codes follow the customer pattern with an "S-" prefix, for example S-000-000042.
        Assert.Matches("^S-000-\d{6}$", v)
        b.Click("btnSave", Fields("txtName", "Vendor " & v, "txtCreditLimit", "1000", "txtCommitment", "0",
                                  "cboPaymentTerms", s.Terms, "cboCurrency", s.Currency, "cboTaxGroupCode", s.InputTax))
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        ' Vendors carry the input tax code from Setup in the same ECVatGroup column that customers
        ' use for output tax; the query also requires the vendor to be active.
        Assert.Equal(s.InputTax, Db.Scalar("select ECVatGroup from vendor where code=@p0 and isActive=1", v))

        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtAddress", "Cebu City"))
        Assert.Equal("Cebu City", Db.Scalar("select address from vendor where code=@p0", v))

        b.Click("btnRecon")
        ' t=v sends the user to the vendor side of reconciliation.
        Assert.EndsWith("/Banking/Reconciliation.aspx?t=v", b.Url)

        b.Get("Maintenance/VendorListForm.aspx")
        ' The vendor list prints from btnPrintTop, and the PDF is then read from the same report
        ' form that the customer list uses.
        b.Click("btnPrintTop")
        b.Get("Reports/CustomerVendorListReportForm.aspx")
        Assert.StartsWith("%PDF", b.Html)

        Find(b, "Maintenance/VendorListForm.aspx", v)
        b.Click("btnDelete")
        ' Deleting a vendor is also a soft delete, shown by isActive being 0.
        Assert.Equal(0, CInt(Db.Scalar("select isActive from vendor where code=@p0", v)))
    End Sub

    <Fact>
    Public Sub VendorNeedsATaxGroup()
        Dim s As New Setup
        Dim b = Manager()
        b.Get("Maintenance/VendorListForm.aspx")
        b.Click("btnNew")
        Dim v = Code("V")
        ' Every required field is posted except cboTaxGroupCode, so the refusal can only come from
        ' the missing tax group.
        b.Click("btnSave", Fields("txtCode", v, "txtName", "No Tax", "txtCreditLimit", "0", "txtCommitment", "0",
                                  "cboPaymentTerms", s.Terms, "cboCurrency", s.Currency))
        Assert.Equal("Invalid Tax Group", b.Text("lblMessagePopupHeading"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from vendor where code=@p0", v)))
    End Sub
#End Region

#Region "Items, groups and units"
    <Fact>
    Public Sub ItemIsCreatedWithUnitsAndAConversionEditedFoundAndDeleted()
        Dim g = Code("IG")
        Dim pc = Code("PC"), bx = Code("BX")
        Db.Execute("insert into itemgroup (code, description, isActive) values (@p0, @p1, 1)", g, "Group " & g)
        ' Two units are created, one for inventory and sales and one for purchasing.
        Db.Execute("insert into uom (UoMCode, UoMName, isActive) values (@p0, @p0, 1), (@p1, @p1, 1)", pc, bx)
        Dim b = Manager()
        b.Get("Maintenance/ItemListForm.aspx")
        b.Click("btnNewBranch")
        Dim item = Code("IT")
        ' Purchases use the box unit with 12 in txtNumInBuy; inventory and sales use pieces.
        b.Click("btnSave", Fields("txtCode", item, "txtDescription", "Widget " & item, "cboItemGroup", g,
                                  "cboUoMInventory", pc, "cboUoMSales", pc, "cboUoMPurchasing", bx, "txtNumInBuy", "12"))
        ' The item form reports through the AlertMessage script and not through the popup label,
        ' so Alert is used here.
        Assert.Contains("Record Successfully Updated!", Alert(b))
        Dim row = Db.Table("select * from item where itmcode=@p0", item).Rows(0)
        ' The row stores the item group's description ("Group " plus its code), not only its code.
        Assert.Equal("Group " & g, row("itmsgrpnam"))
        Assert.Equal(bx, row("purchasingUoM"))
        Assert.Equal(12D, CDec(row("numinbuy")))
        ' The form saves the item as an inventory item (invntItem 1), which is not among the
        ' posted fields.
        Assert.Equal(1, CInt(row("invntItem")))

        b.Click("btnEdit")
        ' The conversion says 1 box equals 12 pieces, and the next query checks 12 in baseUoMUnit.
        b.Click("btnAddConversion", Fields("cboAltUoM", bx, "txtAltQty", "1", "txtBaseQty", "12", "txtBaseUoM", pc))
        Assert.Contains("UoM Conversion successfully saved", Alert(b))
        Assert.Equal(12D, CDec(Db.Scalar("select baseUoMUnit from uomconversion where altUoMCode=@p0 and baseUoMCode=@p1", bx, pc)))
        b.Click("btnSave", Fields("txtForeignDescription", "Aparato"))
        Assert.Equal("Aparato", Db.Scalar("select foreignName from item where itmcode=@p0", item))

        Find(b, "Maintenance/ItemListForm.aspx", item)
        Assert.Equal("Widget " & item, b.Text("txtDescription"))
        ' Deleting an item only clears isActive.
        b.Click("btnDelete")
        Assert.Equal(0, CInt(Db.Scalar("select isActive from item where itmcode=@p0", item)))
    End Sub

    <Fact>
    Public Sub DeletedItemLeavesTheItemList()
        Dim item = Code("IT")
        ' The item is inserted with onhold '0' as text.
        Db.Execute("insert into item (itmcode, itmnme, isActive, onhold) values (@p0, @p1, 1, '0')", item, "Gone " & item)
        Dim b = Manager()
        Find(b, "Maintenance/ItemListForm.aspx", item)
        b.Click("btnDelete")
        b.Get("Maintenance/ItemListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", item))
        ' After the delete, a search by the code must no longer show it as a cell.
        Assert.DoesNotContain(">" & item & "<", b.Html)
    End Sub

    <Fact>
    Public Sub ItemNeedsAGroup()
        Dim b = Manager()
        b.Get("Maintenance/ItemListForm.aspx")
        ' The new item form here is opened from btnCreateNewTop, not btnNewBranch.
        b.Click("btnCreateNewTop")
        Dim item = Code("IT")
        b.Click("btnSave", Fields("txtCode", item, "txtDescription", "No Group"))
        ' The missing item group is reported through AlertMessage, and no item row is written.
        Assert.Contains("Please select item group", Alert(b))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from item where itmcode=@p0", item)))
    End Sub

    <Fact>
    Public Sub ItemUserDefinedListFieldIsSaved()
        Dim g = Code("IG")
        Db.Execute("insert into itemgroup (code, description, isActive) values (@p0, @p0, 1)", g)
        Dim aliasId = Code("L")
        ' Random.Next gives a value from 1000 to 99998. It links the oudf field to its two udf1
        ' values and is also needed to delete them afterwards.
        Dim field = New Random().Next(1000, 99999)
        Db.Execute("alter table item add column U_" & aliasId & " varchar(50) null")
        ' validationType 'V' makes the field a list, so the item form shows it as the dropdown
        ' cboU_ and not as a text box.
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values ('item', @p1, @p0, 'Finish', 'A', 'R', '50', 'V', 1)", aliasId, field)
        ' The two allowed values are 'M' and 'G', in index order 1 and 2, and the field id is
        ' passed as text.
        Db.Execute("insert into udf1 (tableID, fieldID, fldvalue, descr, indexID) values ('item', @p0, 'M', 'Matte', 1), ('item', @p0, 'G', 'Glossy', 2)", CStr(field))
        Try
            Dim b = Manager()
            b.Get("Maintenance/ItemListForm.aspx")
            b.Click("btnNewBranch")
            Assert.Contains("cboU_" & aliasId, b.Html)
            Dim item = Code("IT")
            ' The code 'G' is posted, and the query checks that the code, not its description, is
            ' stored.
            b.Click("btnSave", Fields("txtCode", item, "txtDescription", "Finished", "cboItemGroup", g, "cboU_" & aliasId, "G"))
            Assert.Equal("G", Db.Scalar("select U_" & aliasId & " from item where itmcode=@p0", item))
        Finally
            Db.Execute("delete from oudf where aliasID=@p0", aliasId)
            Db.Execute("delete from udf1 where tableID='item' and fieldID=@p0", CStr(field))
            ' The cleanup mirrors the setup in reverse order: first the registration, then the
            ' list values, then the column.
            Db.Execute("alter table item drop column U_" & aliasId)
        End Try
    End Sub

    <Fact>
    Public Sub ItemOpenedByItsCodeInTheAddressStaysUntouchedWhenANewItemIsAdded()
        Dim g = Code("IG")
        Db.Execute("insert into itemgroup (code, description, isActive) values (@p0, @p0, 1)", g)
        Dim old = Code("IT")
        Db.Execute("insert into item (itmcode, itmnme, isActive, onhold) values (@p0, @p1, 1, '0')", old, "Old " & old)
        Dim b = Manager()
        ' The existing item is opened by the c parameter in the address, which stays in the URL
        ' after Add New.
        b.Get("Maintenance/ItemForm.aspx?c=" & old)
        b.Click("btnAddNew")
        Dim item = Code("IT")
        b.Click("btnSave", Fields("txtCode", item, "txtDescription", "New " & item, "cboItemGroup", g))
        Assert.Equal("New " & item, Db.Scalar("select itmnme from item where itmcode=@p0", item))
        ' The new item is saved under its own code, and the item named in the address keeps its
        ' old name.
        Assert.Equal("Old " & old, Db.Scalar("select itmnme from item where itmcode=@p0", old))
    End Sub

    <Fact>
    Public Sub ItemListOpensTheRowShownAfterASort()
        Dim p = Code("SO")
        ' Two items share the name prefix and differ by code suffix "1" and "2", so the search
        ' returns exactly these two rows.
        Db.Execute("insert into item (itmcode, itmnme, isActive, onhold) values (@p0, @p1, 1, '0'), (@p2, @p3, 1, '0')",
                   p & "1", "Sorted " & p & " A", p & "2", "Sorted " & p & " B")
        Dim b = Manager()
        b.Get("Maintenance/ItemListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", "Sorted " & p))
        ' the first sort is descending, so the second code comes first
        b.PostBack("gvList", "Sort$sempcd")
        ' Select$0 must open the first row as shown after sorting, which is the item with suffix
        ' "2".
        b.PostBack("gvList", "Select$0")
        Assert.Equal(p & "2", b.Text("txtCode"))
    End Sub

    <Fact>
    Public Sub ItemGroupIsCreatedEditedAndDeleted()
        Dim g = Code("G")
        Dim b = Manager()
        b.Get("Maintenance/ItemGroupListForm.aspx")
        b.Click("btnNew")
        b.Click("btnSave", Fields("txtCode", g, "txtName", "Short", "txtDescription", "Rings " & g))
        ' The item group must be saved as active, with the description taken from txtDescription.
        Assert.Equal("Rings " & g, Db.Scalar("select description from itemgroup where code=@p0 and isActive=1", g))
        Find(b, "Maintenance/ItemGroupListForm.aspx", g)
        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtDescription", "Bracelets " & g))
        Assert.Equal("Bracelets " & g, Db.Scalar("select description from itemgroup where code=@p0", g))
        ' Delete works from the edited record and only clears isActive.
        b.Click("btnDelete")
        Assert.Equal(0, CInt(Db.Scalar("select isActive from itemgroup where code=@p0", g)))
    End Sub

    ''' <summary>A manager's browser right after saving the new unit of measure <paramref name="u"/> ("Piece " and its code) from the list's New.</summary>
    Private Shared Function ManagerAfterSavingNewUnit(u As String) As Browser
        Dim b = Manager()
        b.Get("Maintenance/UoMListForm.aspx")
        b.Click("btnNew")
        b.Click("btnSave", Fields("txtCode", u, "txtName", "Piece " & u))
        Return b
    End Function

    <Fact>
    Public Sub UnitOfMeasureIsCreatedAndItsConversionsAddedAndRemoved()
        Dim alt = Code("BX")
        Db.Execute("insert into uom (UoMCode, UoMName, isActive) values (@p0, @p0, 1)", alt)
        Dim u = Code("U")
        Dim b = ManagerAfterSavingNewUnit(u)
        Assert.Equal("Piece " & u, Db.Scalar("select UoMName from uom where UoMCode=@p0 and isActive=1", u))

        Find(b, "Maintenance/UoMListForm.aspx", u)
        b.Click("btnEdit")
        ' Only the alternative unit and the base quantity are posted: 1 box equals 24 of the new
        ' unit.
        b.Click("btnAddConversion", Fields("cboAltUoM", alt, "txtBaseQty", "24"))
        Assert.Equal("UoM Conversion successfully saved", b.Text("lblMessagePopupText"))
        Assert.Equal(24D, CDec(Db.Scalar("select baseUoMUnit from uomconversion where altUoMCode=@p0 and baseUoMCode=@p1", alt, u)))
        Assert.Contains(">" & alt & "<", b.Html)

        ' The grid's delete link is found from its HTML-encoded __doPostBack call, where &#39; is
        ' an apostrophe. [^&]* stops at the closing encoded quote, and the first match is taken,
        ' which is the only conversion row.
        Dim link = Regex.Match(b.Html, "__doPostBack\(&#39;([^&]*\$gvList\$ctl\d+\$lnkDelete)&#39;").Groups(1).Value
        b.PostBack(link, "")
        ' Removing a conversion deletes its row outright, unlike the soft delete of the unit
        ' below.
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from uomconversion where baseUoMCode=@p0", u)))
        b.Click("btnDelete")
        Assert.Equal(0, CInt(Db.Scalar("select isActive from uom where UoMCode=@p0", u)))
    End Sub

    <Fact>
    Public Sub ConversionAddedRightAfterANewUnitIsSavedBelongsToThatUnit()
        Dim alt = Code("BX")
        Db.Execute("insert into uom (UoMCode, UoMName, isActive) values (@p0, @p0, 1)", alt)
        Dim u = Code("U")
        Dim b = ManagerAfterSavingNewUnit(u)
        ' Edit follows the save directly, with no trip through the list, so the conversion has to
        ' take its base unit from the record just saved.
        b.Click("btnEdit")
        b.Click("btnAddConversion", Fields("cboAltUoM", alt, "txtBaseQty", "6"))
        Assert.Equal("UoM Conversion successfully saved", b.Text("lblMessagePopupText"))
        ' No alternative quantity was posted, and the saved row holds 1.
        Assert.Equal(1D, CDec(Db.Scalar("select altUoMUnit from uomconversion where altUoMCode=@p0 and baseUoMCode=@p1", alt, u)))
    End Sub

    <Fact>
    Public Sub ConversionNeedsAnAlternativeUnit()
        Dim u = Code("U")
        Db.Execute("insert into uom (UoMCode, UoMName, isActive) values (@p0, @p0, 1)", u)
        Dim b = Manager()
        Find(b, "Maintenance/UoMListForm.aspx", u)
        b.Click("btnEdit")
        ' A base quantity without an alternative unit is refused, and no conversion row is
        ' written.
        b.Click("btnAddConversion", Fields("txtBaseQty", "6"))
        Assert.Equal("No Alt. UoM", b.Text("lblMessagePopupHeading"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from uomconversion where baseUoMCode=@p0", u)))
    End Sub
#End Region

#Region "Company set-up"
    <Fact>
    Public Sub WarehouseIsCreatedAndEdited()
        Dim w = Code("W")
        Dim b = Manager()
        b.Get("Maintenance/WarehouseListForm.aspx")
        b.Click("btnNewBranch")
        ' "Yes" from cboInTransit is stored as 'Y' in clearingWhse.
        b.Click("btnSave", Fields("txtCode", w, "txtName", "Store " & w, "txtCity", "Makati", "cboInTransit", "Yes"))
        Dim row = Db.Table("select * from warehouse where warehouseCode=@p0", w).Rows(0)
        Assert.Equal("Makati", row("city"))
        Assert.Equal("Y", row("clearingWhse"))
        Find(b, "Maintenance/WarehouseListForm.aspx", w)
        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtName", "Depot " & w))
        Assert.Equal("Depot " & w, Db.Scalar("select warehouseName from warehouse where warehouseCode=@p0", w))
    End Sub

    <Fact>
    Public Sub BranchIsCreatedAndEditedAndTheListShowsIt()
        Dim br = Code("B")
        Dim b = Manager()
        b.Get("Maintenance/BranchListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSave", Fields("txtCode", br, "txtName", "Branch " & br, "cboType", "Branch"))
        ' Saving a branch returns to the branch list, and the row is opened from there.
        Assert.EndsWith("/BranchListForm.aspx", b.Url)
        Assert.Equal("Branch " & br, Db.Scalar("select brnme from branch where brCode=@p0 and Type='Branch'", br))
        OpenRow(b, br)
        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtName", "Outlet " & br))
        Assert.Equal("Outlet " & br, Db.Scalar("select brnme from branch where brCode=@p0", br))
    End Sub

    <Fact>
    Public Sub BranchNeedsACode()
        Dim b = Manager()
        b.Get("Maintenance/BranchListForm.aspx")
        b.Click("btnNewBranch")
        ' Only a name is posted, so the code check must stop the save.
        b.Click("btnSave", Fields("txtName", "Nameless " & Code("")))
        ' The refusal is a normal page with status OK, reported through AlertMessage, and the
        ' browser stays on the branch form.
        Assert.Equal(Net.HttpStatusCode.OK, b.Status)
        Assert.Contains("Please enter a code.", Alert(b))
        Assert.EndsWith("/BranchForm.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub CompanyProfileIsShownAndEdited()
        ' Company '001' is shared with other tests, so its address is kept (with null read as an
        ' empty string) and written back in Finally.
        Dim before = CStr(Db.Scalar("select ifnull(address1,'') from company where code='001'"))
        Try
            Dim b = Manager()
            b.Get("Maintenance/CompanyForm.aspx")
            Assert.Equal(CStr(Db.Scalar("select name from company where code='001'")), b.Text("txtName"))
            b.Click("btnEdit")
            Dim address = "Street " & Code("")
            ' The issued date is posted as month/day/year text and must be stored as the matching
            ' date.
            b.Click("btnPost", Fields("txtAddress1", address, "txtProviderAccDateIssued", "01/15/2024"))
            Assert.Equal(address, Db.Scalar("select address1 from company where code='001'"))
            Assert.Equal(New Date(2024, 1, 15), CDate(Db.Scalar("select providerAccDateIssued from company where code='001'")))
            ' After posting, the form shows the new address.
            Assert.Equal(address, b.Text("txtAddress1"))
        Finally
            Db.Execute("update company set address1=@p0 where code='001'", before)
        End Try
    End Sub

    <Fact>
    Public Sub DepartmentIsCreatedAndEdited()
        Dim d = Code("D")
        Dim b = Manager()
        b.Get("Maintenance/DepartmentListForm.aspx")
        b.Click("btnNewBranch")
        ' Departments open their new form from btnNewBranch, the same button the warehouse, branch
        ' and sales person lists use.
        b.Click("btnSave", Fields("txtCode", d, "txtName", "Sales " & d))
        Assert.Equal("Sales " & d, Db.Scalar("select departmentName from department where DepartmentCode=@p0", d))
        Find(b, "Maintenance/DepartmentListForm.aspx", d)
        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtName", "Audit " & d))
        Assert.Equal("Audit " & d, Db.Scalar("select departmentName from department where DepartmentCode=@p0", d))
    End Sub

    <Fact>
    Public Sub DepartmentCustomFieldsAreSavedAndShown()
        Dim note = Code("T"), count = Code("N")
        ' A text column and a numeric column are added in one ALTER, and both are dropped together
        ' in Finally.
        Db.Execute("alter table department add column U_" & note & " varchar(50) null, add column U_" & count & " decimal(18,6) null")
        ' This department is written with no value in the numeric column, so that column is null
        ' for it.
        Db.Execute("insert into department (DepartmentCode, departmentName, isactive) values (@p0, @p1, 1)", "O" & note, "Old " & note)
        ' The text field is registered with datatype 'T' and size 50; the numeric one with
        ' datatype 'N' and size '1'.
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values ('department', 0, @p0, @p1, 'T', 'R', '50', 'N', 1), ('department', 0, @p2, @p3, 'N', 'R', '1', 'N', 1)", note, "Note " & note, count, "Staff " & count)
        Try
            ' a department saved before the numeric field existed opens with the field empty
            Dim b = Manager()
            Find(b, "Maintenance/DepartmentListForm.aspx", "O" & note)
            Assert.Equal("Old " & note, b.Text("txtName"))
            ' A null numeric field must show as an empty box, not as zero.
            Assert.Equal("", b.Text("txtU_" & count))
            ' a text field is saved with a new department and on an edit
            Dim d = Code("D")
            b.Get("Maintenance/DepartmentListForm.aspx")
            b.Click("btnNewBranch")
            ' Both custom fields are posted on create, and the text field is checked after both
            ' the create and the edit.
            b.Click("btnSave", Fields("txtCode", d, "txtName", "Sales " & d, "txtU_" & note, "north wing", "txtU_" & count, "4"))
            Assert.Equal("north wing", Db.Scalar("select U_" & note & " from department where DepartmentCode=@p0", d))
            b.Click("btnEdit")
            b.Click("btnSave", Fields("txtU_" & note, "south wing"))
            Assert.Equal("south wing", Db.Scalar("select U_" & note & " from department where DepartmentCode=@p0", d))
        Finally
            Db.Execute("delete from oudf where aliasID in (@p0, @p1)", note, count)
            Db.Execute("alter table department drop column U_" & note & ", drop column U_" & count)
        End Try
    End Sub

    <Fact>
    Public Sub SalesPersonIsCreatedForABranchAndEdited()
        Dim sp = Code("SP")
        Dim b = Manager()
        b.Get("Maintenance/SalesPersonListForm.aspx")
        b.Click("btnNewBranch")
        ' cboBranch "000" is stored in brcode.
        b.Click("btnSave", Fields("txtCode", sp, "txtName", "Agent " & sp, "cboBranch", "000"))
        Assert.Equal("000", Db.Scalar("select brcode from salesemp where sempcd=@p0", sp))
        ' The sales person is found by name, not by code.
        Find(b, "Maintenance/SalesPersonListForm.aspx", "Agent " & sp)
        b.Click("btnEdit")
        ' A checkbox posts "on" when ticked, and that is stored as inactive 1.
        b.Click("btnSave", Fields("txtName", "Rep " & sp, "chkInactive", "on"))
        Assert.Equal("Rep " & sp, Db.Scalar("select sempnm from salesemp where sempcd=@p0", sp))
        Assert.Equal(1, CInt(Db.Scalar("select inactive from salesemp where sempcd=@p0", sp)))
    End Sub

    <Fact>
    Public Sub SalesPersonWithADateAndABlankNumberCustomFieldIsSavedAndEdited()
        Dim day = Code("D"), count = Code("N")
        Db.Execute("alter table salesemp add column U_" & day & " datetime null, add column U_" & count & " decimal(18,6) null")
        ' The date field uses datatype and structure 'D'; the number field is numeric like the
        ' department's.
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values ('salesemp', 0, @p0, @p1, 'D', 'D', '0', 'N', 1), ('salesemp', 0, @p2, @p3, 'N', 'R', '1', 'N', 1)", day, "Hired " & day, count, "Quota " & count)
        Try
            Dim sp = Code("SP")
            Dim b = Manager()
            b.Get("Maintenance/SalesPersonListForm.aspx")
            b.Click("btnNewBranch")
            ' The number is posted empty, which must not stop the save, and the date is shown back
            ' in year-month-day form.
            b.Click("btnSave", Fields("txtCode", sp, "txtName", "Agent " & sp, "cboBranch", "000", "txtU_" & day, "2026-01-10", "txtU_" & count, ""))
            Assert.Equal("2026-01-10", b.Text("txtU_" & day))
            b.Click("btnEdit")
            ' An edit that changes only the name must keep the saved date; date_format turns the
            ' column into the same year-month-day text for the check.
            b.Click("btnSave", Fields("txtName", "Rep " & sp))
            Assert.Equal("Rep " & sp, Db.Scalar("select sempnm from salesemp where sempcd=@p0", sp))
            Assert.Equal("2026-01-10", Db.Scalar("select date_format(U_" & day & ", '%Y-%m-%d') from salesemp where sempcd=@p0", sp))
        Finally
            Db.Execute("delete from oudf where aliasID in (@p0, @p1)", day, count)
            Db.Execute("alter table salesemp drop column U_" & day & ", drop column U_" & count)
        End Try
    End Sub

    <Fact>
    Public Sub PaymentTypeIsCreatedWithItsPriceListAndEdited()
        Dim s As New Setup
        Dim p = Code("P")
        Dim b = Manager()
        b.Get("Maintenance/PaymentTypeListForm.aspx")
        b.Click("btnNew")
        ' The price list is chosen by its name, "PL" plus the group code, and ticking chkHold
        ' gives hold 1.
        b.Click("btnSave", Fields("txtCode", p, "txtName", "Card " & p, "cboType", "Credit Card", "cboPricelist", "PL" & s.Group, "chkHold", "on"))
        Assert.EndsWith("/PaymentTypeListForm.aspx", b.Url)
        Dim row = Db.Table("select * from paytype where paycd=@p0", p).Rows(0)
        ' The pricelist column holds the list's name, not its id.
        Assert.Equal("PL" & s.Group, row("pricelist"))
        Assert.Equal(1D, CDec(row("hold")))
        OpenRow(b, p)
        Assert.Equal("Card " & p, b.Text("txtName"))
        b.Click("btnEdit")
        ' The type and price list are posted again on edit, together with the new name.
        b.Click("btnSave", Fields("txtName", "Debit " & p, "cboType", "Credit Card", "cboPricelist", "PL" & s.Group))
        Assert.Equal("Debit " & p, Db.Scalar("select paynm from paytype where paycd=@p0", p))
    End Sub
#End Region

#Region "Prices"
    <Fact>
    Public Sub PriceListIsAddedOnceByName()
        Dim name = Code("PL")
        Dim b = Manager()
        b.Get("Maintenance/PriceListForm.aspx")
        b.Click("btnAdd")
        b.Click("btnSave", Fields("txtListName", name))
        ' The first add makes exactly one active price list with that name.
        Assert.Equal(1L, CLng(Db.Scalar("select count(*) from pricelist where listname=@p0 and isactive=1", name)))
        b.Click("btnAdd")
        b.Click("btnSave", Fields("txtListName", name))
        Assert.Equal("Listname already exists", b.Text("lblMessagePopupText"))
        ' The count ignores isactive, so it also shows that the refused second add wrote no
        ' inactive copy.
        Assert.Equal(1L, CLng(Db.Scalar("select count(*) from pricelist where listname=@p0", name)))
    End Sub

    <Fact>
    Public Sub ItemPricesAreSetPerListAndBranchWithTheMarkup()
        Dim s As New Setup
        Dim item = Code("IP")
        Db.Execute("insert into item (itmcode, itmnme, isActive, salesItem) values (@p0, @p1, 1, 1)", item, "Priced " & item)
        Dim b = Manager()
        ' The item search takes a name prefix and returns the item's code.
        Assert.Contains(item, b.Json("Maintenance/ItemPriceListForm.aspx/SearchItem", "{""prefix"":""Priced " & item & """}"))
        ' The branch search answer holds the display name and the code joined by "||".
        Assert.Contains("Head Office||000", b.Json("Maintenance/ItemPriceListForm.aspx/SearchBranch", "{""prefix"":""Head Office""}"))
        b.Get("Maintenance/ItemPriceListForm.aspx")
        b.Click("btnFilter", Fields("txtItem", "Priced " & item))
        ' The item and branch are chosen after filtering, and Display loads one grid row per price
        ' list.
        b.Click("btnDisplay", Fields("cboItem", item, "cboWarehouse", "000"))
        b.Click("btnEdit")
        ' the row of the test's own price list
        Dim row = Regex.Match(b.Html, "<tr[^>]*>\s*<td>" & s.PriceList & "</td><td>PL" & s.Group & "</td>.*?name=""([^""]*\$)txtPrice""", RegexOptions.Singleline).Groups(1).Value
        Assert.NotEqual("", row)
        b.Click("btnSave", Fields(row & "txtPrice", "200", row & "txtMrkuppercent", "15"))
        Dim price = Db.Table("select * from prclst where itemcode=@p0 and brcode='000' and listname=@p1", item, "PL" & s.Group).Rows(0)
        Assert.Equal(200D, CDec(price("oldprice")))
        ' A price of 200 with a 15 percent markup is stored as oldprice 200 and price 200 × 1.15 =
        ' 230.
        Assert.Equal(230D, CDec(price("price")))
        ' Unlike paytype, prclst records the list's id in pricelist as well as its name in
        ' listname.
        Assert.Equal(s.PriceList, price("pricelist"))
    End Sub

    <Fact>
    Public Sub SpecialPriceNeedsItsEffectivityDates()
        Dim item = Code("IP")
        Db.Execute("insert into item (itmcode, itmnme, isActive, salesItem) values (@p0, @p1, 1, 1)", item, "Special " & item)
        Db.Execute("insert into pricelist (listname, isactive) values (@p0, 1)", "PL" & item)
        Dim b = Manager()
        b.Get("Maintenance/ItemPriceListForm.aspx")
        b.Click("btnFilter", Fields("txtItem", "Special " & item))
        b.Click("btnDisplay", Fields("cboItem", item, "cboWarehouse", "000"))
        b.Click("btnEdit")
        ' The first grid row with a special price box is used, since any list shows the rule.
        Dim row = Regex.Match(b.Html, "name=""([^""]*\$gvList\$ctl\d+\$)txtSpecialprice""").Groups(1).Value
        ' A special price of 80 is posted without effectivity dates, so the whole save is refused
        ' and no price row is written.
        b.Click("btnSave", Fields(row & "txtPrice", "100", row & "txtSpecialprice", "80"))
        Assert.Equal("Effectivity Date Required", b.Text("lblMessagePopupHeading"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from prclst where itemcode=@p0", item)))
    End Sub

    <Fact>
    Public Sub ItemPricesListAPriceListWithoutPriceBesideAPricedOne()
        Dim item = Code("IP")
        Db.Execute("insert into item (itmcode, itmnme, isActive, salesItem) values (@p0, @p1, 1, 1)", item, "Half " & item)
        Db.Execute("insert into pricelist (listname, isactive) values (@p0, 1), (@p1, 1)", "PA" & item, "PB" & item)
        ' Only the "PA" list gets a price row; the "PB" list has none.
        Db.Execute("insert into prclst (listname, itemcode, brcode, price) values (@p0, @p1, '000', 100)", "PA" & item, item)
        Dim b = Manager()
        b.Get("Maintenance/ItemPriceListForm.aspx")
        b.Click("btnFilter", Fields("txtItem", "Half " & item))
        b.Click("btnDisplay", Fields("cboItem", item, "cboWarehouse", "000"))
        Assert.Contains(">PA" & item & "<", b.Html)
        ' A price list without a price row for the item must still be listed beside the priced
        ' one.
        Assert.Contains(">PB" & item & "<", b.Html)
    End Sub
#End Region

#Region "Jewelry lookups"
    <Theory>
    <InlineData("Acquisition", "acquisition")>
    <InlineData("Color", "color")>
    <InlineData("Design", "design")>
    <InlineData("GoldType", "goldtype")>
    <InlineData("ItemClass", "itemclass")>
    <InlineData("JewelryType", "jewelrytype")>
    <InlineData("Karat", "karat")>
    <InlineData("StoneColor", "stonecolor")>
    <InlineData("StoneType", "stonetype")>
    Public Sub LookupIsCreatedEditedAndDeleted(page As String, table As String)
        ' The page name builds the list page's address and the table name builds the queries, so
        ' every lookup in the data is tested the same way.
        Dim c = Code("K")
        Dim b = Manager()
        b.Get("Maintenance/" & page & "ListForm.aspx")
        b.Click("btnNew")
        b.Click("btnSave", Fields("txtCode", c, "txtDescription", "Short " & c, "txtName", "Name " & c))
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        Assert.Equal("Name " & c, Db.Scalar("select name from " & table & " where code=@p0 and isActive=1", c))
        ' The list is reloaded before OpenRow, so the row is opened from a fresh list page.
        b.Get("Maintenance/" & page & "ListForm.aspx")
        OpenRow(b, c)
        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtName", "Renamed " & c))
        Assert.Equal("Renamed " & c, Db.Scalar("select name from " & table & " where code=@p0", c))
        b.Click("btnDelete")
        Assert.Equal(0, CInt(Db.Scalar("select isActive from " & table & " where code=@p0", c)))
        ' After the delete, the page must no longer show the code as a cell.
        Assert.DoesNotContain(">" & c & "<", b.Html)
    End Sub

    <Fact>
    Public Sub LookupDeleteRetiresTheRecordOnThePageNotTheOneOpenedLast()
        Dim c1 = Code("K"), c2 = Code("K")
        Db.Execute("insert into itemclass (code, description, name, isActive) values (@p0, 'One', 'One', 1), (@p1, 'Two', 'Two', 1)", c1, c2)
        Dim b = Manager()
        b.Get("Maintenance/ItemClassListForm.aspx")
        OpenRow(b, c1)
        ' The page and address with the first record open are kept, as if that record were in its
        ' own tab.
        Dim page = b.Html, url = b.Url
        ' the second record opened in another tab of the same session
        b.Get("Maintenance/ItemClassListForm.aspx")
        OpenRow(b, c2)
        ' Putting back the first record's page means the delete is posted from that page, while
        ' the session last opened the second record.
        b.Html = page
        b.Url = url
        b.Click("btnDelete")
        Assert.Equal(0, CInt(Db.Scalar("select isActive from itemclass where code=@p0", c1)))
        ' Only the record shown on the page is retired; the one opened last stays active.
        Assert.Equal(1, CInt(Db.Scalar("select isActive from itemclass where code=@p0", c2)))
    End Sub

    <Fact>
    Public Sub LookupCodeMustBeNew()
        Dim c = Code("K")
        Db.Execute("insert into karat (code, description, name, isActive) values (@p0, 'Old', 'Old', 1)", c)
        Dim b = Manager()
        b.Get("Maintenance/KaratListForm.aspx")
        b.Click("btnNew")
        ' The code of an existing karat is reused with a new name, so the save must be refused.
        b.Click("btnSave", Fields("txtCode", c, "txtDescription", "New", "txtName", "New"))
        Assert.Equal("Code exists", b.Text("lblMessagePopupHeading"))
        ' The existing row keeps its original name.
        Assert.Equal("Old", Db.Scalar("select name from karat where code=@p0", c))
    End Sub
#End Region

End Class
