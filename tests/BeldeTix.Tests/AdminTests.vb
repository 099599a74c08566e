Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Administration: users, roles and menu access, print layouts, document printing, user-defined
''' fields, approvals and the messages that link to documents.</summary>
Public Class AdminTests

    ''' <summary>
    ''' Appends the first six hex digits of a new GUID's "N" form (32 hex digits, no hyphens) to the
    ''' prefix. For example, "u" becomes "u" plus six hex characters. Codes, names and aliases made
    ''' this way differ from run to run, so rows left by earlier runs cannot clash with them.
    ''' </summary>
    Private Shared Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    ''' <summary>The script of the page's last AlertMessage call (the pages pass heading, then message).</summary>
    Private Shared Function Alert(b As Browser) As String
        ' Each captured part stops at the first single quote. If a heading or message contains an
        ' apostrophe, there is no match and the function returns an empty string.
        Dim m = Regex.Match(b.Html, "AlertMessage\('([^']*)', '([^']*)'\)")
        ' Joins heading and message with ": ". For example, "Saved!" and "Record Successfully
        ' Saved!" give "Saved!: Record Successfully Saved!", the form every Assert.Equal in this
        ' class compares against. With no match the result is empty, so such an assertion fails
        ' and shows the difference.
        Return If(m.Success, m.Groups(1).Value & ": " & m.Groups(2).Value, "")
    End Function

    ''' <summary>Searches a list page and opens the row whose code (its second cell) is <paramref name="code"/>, as its Open link does.</summary>
    Private Shared Sub OpenFromList(b As Browser, listPage As String, code As String)
        b.Get(listPage)
        b.Click("btnSearch", Fields("txtSearch", code))
        ' The pattern takes the Select$n argument of an Open link, then requires the next cell's
        ' whole text to be the escaped code. A code that is only a prefix of another row's code
        ' therefore does not match. Group 1 is the row index n.
        Dim row = Regex.Match(b.Html, "Select\$(\d+)[^>]*>Open</a>\s*</td>\s*<td>" & Regex.Escape(code) & "</td>")
        Assert.True(row.Success, code & " is not in the list")
        ' Replays the grid postback that the matched row's Open link carries, using the same
        ' Select$n argument.
        b.PostBack("gvList", "Select$" & row.Groups(1).Value)
    End Sub

    ''' <summary>The ddlAccess field of each RoleForm grid row, by the row's module id.</summary>
    Private Shared Function AccessFields(b As Browser) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Expects three adjacent cells: a numeric module id, a text cell, and then a select whose
        ' name ends in ddlAccess. The full select name is kept, so callers can post a value for
        ' one module by its id. If an id repeats, the later row overwrites the earlier one in the
        ' dictionary.
        For Each m As Match In Regex.Matches(b.Html, "<td[^>]*>(\d+)</td>\s*<td[^>]*>[^<]*</td>\s*<td[^>]*>\s*<select name=""([^""]*ddlAccess)""")
            d(m.Groups(1).Value) = m.Groups(2).Value
        Next
        Return d
    End Function

    ''' <summary>Creates a user on UserForm as the manager does; returns its code.</summary>
    Private Shared Function CreateUser(manager As Browser, roleID As String, password As String) As String
        ' A fresh code keeps the new user from hitting the "Code exists" refusal that
        ' UserFormRefusesAMissingPasswordAndATakenCode shows.
        Dim code = Unique("u")
        manager.Get("Maintenance/UserListForm.aspx")
        manager.Click("btnNewBranch")
        ' Branch 000, department ADMIN and warehouse WHSEMAIN are the same choices the other user
        ' test saves. The assertion below confirms that the save succeeded with them.
        manager.Click("btnSave", Fields("txtCode", code, "txtName", "User " & code, "txtPassword", password, "cboBranch", "000",
                                        "cboDepartment", "ADMIN", "cboRole", roleID, "cboWarehouse", "WHSEMAIN"))
        Assert.Equal("Saved!: Record Successfully Saved!", Alert(manager))
        Return code
    End Function

    <Fact>
    Public Sub AUserMadeOnUserFormLogsInAndIsFoundInTheList()
        Dim center = Unique("CC")
        ' The cost center is inserted directly, with a unique code and name, so the showroom
        ' search below finds exactly this row.
        Db.Execute("insert into costcenter (prcCode, prcName, dimcode, isActive) values (@p0, @p1, '2', 1)", center, "Showroom " & center)
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Get("Maintenance/UserListForm.aspx")
        b.Click("btnNewBranch")
        ' On the user list, btnNewBranch leads to the user form, not a branch form.
        Assert.Contains("UserForm.aspx", b.Url)

        Dim code = Unique("u")
        b.Click("btnSearchShrm", Fields("txtSearchShrm", center))
        Assert.Contains("Showroom " & center, b.Html)
        ' Row 0 is the only possible result, because the search text is the unique cost-center
        ' code.
        b.PostBack("gvShrmList", "Select$0")
        Assert.Equal(center, b.Text("txtShrm"))
        ' "on" is the value a checked check box posts. The row check below expects it to be stored
        ' in admin as "1".
        b.Click("btnSave", Fields("txtCode", code, "txtName", "User " & code, "txtPassword", "pw1", "cboBranch", "000",
                                  "cboDepartment", "ADMIN", "cboRole", "1", "cboWarehouse", "WHSEMAIN", "chkAdmin", "on"))
        Assert.Equal("Saved!: Record Successfully Saved!", Alert(b))
        Dim row = Db.Table("select brcode, departmentCode, roleID, defaultWarehouse, U_SHRM, admin, inactive from users where usercd = @p0", code).Rows(0)
        ' The values are compared as strings, in the order of the select list, so the array order
        ' must match the columns queried above.
        Assert.Equal({"000", "ADMIN", "1", "WHSEMAIN", center, "1", "0"},
                     {row(0).ToString(), row(1).ToString(), row(2).ToString(), row(3).ToString(), row(4).ToString(), row(5).ToString(), row(6).ToString()})

        Dim user As New Browser
        ' Logging in as the new user proves that the saved password works, not only that the row
        ' exists.
        user.Login(code, "pw1")
        Assert.Contains("default.aspx", user.Url, StringComparison.OrdinalIgnoreCase)
        Assert.Equal("User " & code, user.Text("lblName"))

        OpenFromList(b, "Maintenance/UserListForm.aspx", code)
        Assert.Equal(code, b.Text("txtCode"))
        b.Click("btnEdit")
        ' Only the changed name and a new password are posted. A new Browser then logs in with
        ' pw2, which checks both the rename and the password change.
        b.Click("btnSave", Fields("txtName", "Renamed " & code, "txtPassword", "pw2"))
        Assert.Equal("Renamed " & code, CStr(Db.Scalar("select usernm from users where usercd = @p0", code)))
        user = New Browser
        user.Login(code, "pw2")
        Assert.Equal("Renamed " & code, user.Text("lblName"))
    End Sub

    <Fact>
    Public Sub UserFormRefusesAMissingPasswordAndATakenCode()
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Get("Maintenance/UserListForm.aspx")
        b.Click("btnNewBranch")
        ' "manager" is the login every test uses, so the code is already taken. The save is
        ' repeated with one field corrected each time, which shows the order of the checks:
        ' password, then role, then code.
        Dim form = Fields("txtCode", "manager", "txtName", Unique("Someone "), "txtPassword", "", "cboBranch", "000",
                          "cboDepartment", "ADMIN", "cboRole", "1")
        b.Click("btnSave", form)
        Assert.Equal("No password: Please enter a password.", Alert(b))
        form("txtPassword") = "pw1"
        ' The password is now filled in, so role "0" is refused as no role. The first save with
        ' role "1" was refused for the password alone.
        form("cboRole") = "0"
        b.Click("btnSave", form)
        Assert.Equal("No role: Please select a role.", Alert(b))
        form("cboRole") = "1"
        b.Click("btnSave", form)
        Assert.Equal("Code exists: Code already exists", Alert(b))
        ' Exactly one manager row must remain, so the refused save inserted nothing.
        Assert.Equal(1, CInt(Db.Scalar("select count(*) from users where usercd = 'manager'")))
    End Sub

    <Fact>
    Public Sub ARoleSeesOnlyItsTickedPagesReadOnlyWhereTickedSo()
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Get("Maintenance/RoleListForm.aspx")
        b.Click("btnNewBranch")
        ' The name contains a backslash. The asserts below compare it literally after the save and
        ' in the list, so the name must round-trip unchanged.
        Dim name = Unique("Branch\Clerk ")
        b.Click("btnSave", Fields("txtName", name))
        Assert.Equal("Saved!: Record Successfully Saved!", Alert(b))
        ' The new role's id is read back from txtCode after the save.
        Dim role = b.Text("txtCode")
        Assert.Equal(name, CStr(Db.Scalar("select roleName from roles where roleID = @p0", role)))

        b.Click("btnEdit")
        Dim access = AccessFields(b)
        ' Expects one access drop-down per active menu entry that has a real url and a parent,
        ' that is, one per page and none for group headings.
        Assert.Equal(CInt(Db.Scalar("select count(*) from menu where isActive = 1 and url <> 'javascript:;' and parentMenuID <> 0")), access.Count)
        ' Only modules 39 and 34 are posted. Module 60 is not posted at all, and the assertion
        ' below expects it stored as NoAccess.
        b.Click("btnSave", Fields(access("39"), "FullAccess", access("34"), "ReadOnly"))
        Assert.Equal("FullAccess", CStr(Db.Scalar("select accessType from roleaccess where roleID = @p0 and moduleID = 39", role)))
        Assert.Equal("ReadOnly", CStr(Db.Scalar("select accessType from roleaccess where roleID = @p0 and moduleID = 34", role)))
        Assert.Equal("NoAccess", CStr(Db.Scalar("select accessType from roleaccess where roleID = @p0 and moduleID = 60", role)))

        b.Get("Maintenance/RoleListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", name))
        Assert.Contains("<td>" & name & "</td>", b.Html)
        OpenFromList(b, "Maintenance/RoleListForm.aspx", role)
        Assert.Equal(role, b.Text("txtCode"))
        ' The Singleline pattern runs lazily from module 34's select tag to its first closing tag.
        ' Only that field's options are checked, and one of them must be selected as ReadOnly.
        Assert.Matches("<option selected=""selected"" value=""ReadOnly"">", Regex.Match(b.Html, "<select name=""" & Regex.Escape(AccessFields(b)("34")) & """.*?</select>", RegexOptions.Singleline).Value)

        ' CreateUser moves this browser away from the role form, so the role checks above must
        ' come first.
        Dim user = CreateUser(b, role, "pw1")
        Dim clerk As New Browser
        clerk.Login(user, "pw1")
        Assert.Contains("href=""/QPortal/Sales/InvoiceListForm.aspx""", clerk.Html)
        Assert.Contains("href=""/QPortal/Sales/SalesOrderListForm.aspx""", clerk.Html)
        Assert.DoesNotContain("ARCreditMemoListForm.aspx", clerk.Html)
        Assert.DoesNotContain("UserListForm.aspx", clerk.Html)

        clerk.Get("Sales/ARCreditMemoListForm.aspx")
        ' A page the role has no access to leads to AccessDeniedForm rather than to the page.
        Assert.Contains("AccessDeniedForm.aspx", clerk.Url)
        clerk.Get("Sales/InvoiceListForm.aspx")
        Assert.Contains("InvoiceListForm.aspx", clerk.Url)

        ' read only: the sales order form opens without its save and post buttons
        clerk.Get("Sales/SalesOrderListForm.aspx")
        Assert.Contains("SalesOrderListForm.aspx", clerk.Url)
        Dim full As New Browser
        full.Login("manager", "manager")
        ' The manager's session shows btnSaveAsDraft. This proves the button exists for full
        ' access, so its absence for the clerk below comes from ReadOnly and not from the form
        ' lacking it.
        full.Get("Sales/SalesOrderForm.aspx")
        Assert.NotNull(full.Text("btnSaveAsDraft"))
        clerk.Get("Sales/SalesOrderForm.aspx")
        Assert.Contains("SalesOrderForm.aspx", clerk.Url)
        ' The test reads Nothing from Text as the control not being on the page.
        Assert.Null(clerk.Text("btnSaveAsDraft"))
        Assert.Null(clerk.Text("btnPost"))
    End Sub

    <Fact>
    Public Sub RoleFormRefusesAMissingOrTakenName()
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Get("Maintenance/RoleListForm.aspx")
        b.Click("btnNewBranch")
        ' A single space is refused the same way as an empty name.
        b.Click("btnSave", Fields("txtName", " "))
        Assert.Equal("No Name: Please enter a Name.", Alert(b))
        Dim before = CInt(Db.Scalar("select count(*) from roles"))
        ' Administrator is an existing role name. Comparing the role count before and after shows
        ' the refused save added no row.
        b.Click("btnSave", Fields("txtName", "Administrator"))
        Assert.Equal("Name exists: Role Name already exists", Alert(b))
        Assert.Equal(before, CInt(Db.Scalar("select count(*) from roles")))
    End Sub

    <Fact>
    Public Sub APrintLayoutIsCreatedEditedAndDeletedOnItsPages()
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Get("Maintenance/ReportLayoutListForm.aspx")
        b.Click("btnCreateNewTop")
        Dim name = Unique("Delivery slip ")
        ' Report type L and doc type S are saved as posted. After the edit, the list row reads
        ' "Delivery" and "Layout" for module 35 and type L.
        Dim form = Fields("txtName", name, "cboModule", "35", "txtAuthor", "tester", "cboReportType", "L", "cboDocType", "S",
                          "txtSPName", "rpt_Delivery", "txtCrystalReportName", "DeliverySlip", "txtCrystalReportPath", "~/Reports/Sales/DeliverySlip.rpt")
        b.Click("btnSave", form)
        ' This page reports through a popup label, not through AlertMessage, so Alert is not used
        ' here.
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        Dim id = b.Text("txtID")
        Dim row = Db.Table("select moduleID, docType, reportType, spName, crystalPath, isActive from rptlout where layoutID = @p0", id).Rows(0)
        Assert.Equal({"35", "S", "L", "rpt_Delivery", "~/Reports/Sales/DeliverySlip.rpt", "1"},
                     {row(0).ToString(), row(1).ToString(), row(2).ToString(), row(3).ToString(), row(4).ToString(), row(5).ToString()})

        b.Click("btnEdit")
        b.Click("btnSave", Fields("txtName", name & " v2", "cboDocType", "I"))
        Assert.Equal("I", CStr(Db.Scalar("select docType from rptlout where layoutID = @p0", id)))

        b.Get("Maintenance/ReportLayoutListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", name))
        Assert.Matches(Regex.Escape(name) & " v2</td>\s*<td>Delivery</td>\s*<td>Layout</td>", b.Html)
        b.PostBack("gvList", "Select$0")
        Assert.Equal(id, b.Text("txtID"))
        Assert.Equal(name & " v2", b.Text("txtName"))
        b.Click("btnDelete")
        Assert.Contains("ReportLayoutListForm.aspx", b.Url)
        ' Delete keeps the row and only sets isActive to 0. The list search by id below must then
        ' leave the name out of the grid.
        Assert.Equal(0, CInt(Db.Scalar("select isActive from rptlout where layoutID = @p0", id)))
        b.Click("btnSearch", Fields("txtSearch", id))
        Assert.DoesNotContain(name, b.Text("gvList"))

        ' the seeded layouts are the system's: they open read-only
        OpenFromList(b, "Maintenance/ReportLayoutListForm.aspx", CStr(Db.Scalar("select min(layoutID) from rptlout where author = 'SYSTEM' and isActive = 1")))
        Assert.Equal("SYSTEM", b.Text("txtAuthor"))
        Assert.Matches("<input[^>]*name=""[^""]*btnEdit""[^>]*disabled", b.Html)
    End Sub

    <Fact>
    Public Sub ALayoutNeedsAnExistingProcedureOfOneParameter()
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Get("Maintenance/ReportLayoutListForm.aspx")
        b.Click("btnNew")
        Dim name = Unique("Bad layout ")
        Dim form = Fields("txtName", name, "cboModule", "0", "txtAuthor", "tester", "cboReportType", "L", "cboDocType", "I",
                          "txtSPName", "rpt_NoSuchProcedure", "txtCrystalReportName", "X", "txtCrystalReportPath", "~/Reports/X.rpt")
        ' The checks run in this order: a module must be chosen, the procedure must exist, and
        ' then its parameter count is checked.
        b.Click("btnSave", form)
        Assert.Equal("Please select a module.", b.Text("lblMessagePopupText"))
        form("cboModule") = "34"
        b.Click("btnSave", form)
        Assert.Equal("SP does not Exists", b.Text("lblMessagePopupText"))
        form("txtSPName") = "SalesOrderItem_Report_V2"
        b.Click("btnSave", form)
        ' The refused saves must leave no row with this name.
        Assert.Equal("The SP has multiple parameters. Kindly put one parameter only.", b.Text("lblMessagePopupText"))
        Assert.Equal(0, CInt(Db.Scalar("select count(*) from rptlout where layoutName = @p0", name)))
        ' With report type R, the same two-parameter procedure is accepted. The one-parameter
        ' refusal above came with type L.
        form("cboReportType") = "R"
        b.Click("btnSave", form)
        Assert.Equal(1, CInt(Db.Scalar("select count(*) from rptlout where layoutName = @p0", name)))
        ' Deactivates the layout this test made, so later list searches do not show it.
        Db.Execute("update rptlout set isActive = 0 where layoutName = @p0", name)
    End Sub

    <Fact>
    Public Sub EveryDocumentModuleWithAPrintLinkHasALayoutWhoseProcedureExists()
        ' Each listed module must have at least one active layout with doc type I. That layout's
        ' spName must name a routine in the schema the connection uses, which is what the join on
        ' database() restricts to.
        Dim modules = {"33", "34", "35", "14", "63", "39", "58", "16", "60", "36", "17", "23", "24", "25", "53", "52", "40", "54", "31", "30", "32", "66", "28", "74", "45", "46"}
        For Each m In modules
            Assert.True(CInt(Db.Scalar("select count(*) from rptlout r join information_schema.routines p on p.routine_schema = database() and p.routine_name = r.spName " &
                                       "where r.isActive = 1 and r.docType = 'I' and r.moduleID = @p0", m)) > 0, "module " & m)
        Next
    End Sub

    <Fact>
    Public Sub APrintLinkRunsTheLayoutsProcedureAndShowsThePdf()
        Dim so = Unique("SO-P")
        ' The order header has an empty draftNo and status Open. Its two lines total 20 + 5 = 25.
        Db.Execute("insert into salesorderh (transNo, draftNo, transdate, documentDate, status) values (@p0, '', curdate(), curdate(), 'Open')", so)
        Db.Execute("insert into salesorderl (transNo, itemcd, itemnm, qty, unitprice, lineTotalLocal) values (@p0, 'IT1', 'Widget', 2, 10, 20), (@p0, 'IT2', 'Gadget', 1, 5, 5)", so)
        Dim layout = Db.Scalar("select min(layoutID) from rptlout where isActive = 1 and moduleID = '34'")
        Dim b As New Browser
        b.Login("manager", "manager")
        ' The print page ends on DisplayPrintForm, whose response is the PDF itself, starting with
        ' the %PDF header.
        Dim pdf = b.Get("Reports/PrintReportForm.aspx?m=34&l=" & layout & "&t=" & so)
        Assert.Contains("DisplayPrintForm.aspx", b.Url)
        Assert.StartsWith("%PDF", pdf)
        ' ReportDocument.Title returns the file name of the loaded layout path without its
        ' extension, and PdfExport writes the first line as the document title. For example,
        ' "~/Reports/Sales/DeliverySlip.rpt" gives /Title(DeliverySlip).
        Assert.Contains("/Title(" & IO.Path.GetFileNameWithoutExtension(CStr(Db.Scalar("select crystalPath from rptlout where layoutID = @p0", layout))) & ")", pdf)

        ' the file is shown once: opening the page again closes the window
        b.Get("Reports/DisplayPrintForm.aspx")
        ' A second visit returns no PDF, only a script that closes the window.
        Assert.DoesNotContain("%PDF", b.Html)
        Assert.Contains("window.close();", b.Html)
    End Sub

    <Fact>
    Public Sub APrintLinkOfAnUnknownLayoutShowsNoPdf()
        Dim b As New Browser
        b.Login("manager", "manager")
        ' No layout is expected to have id 999999, so the browser stays on the print page without
        ' a PDF.
        b.Get("Reports/PrintReportForm.aspx?m=34&l=999999&t=none")
        Assert.Contains("PrintReportForm.aspx", b.Url)
        Assert.DoesNotContain("%PDF", b.Html)
    End Sub

    <Fact>
    Public Sub AUserDefinedFieldShowsOnItsTablesFormAndIsSavedWithIt()
        Dim b As New Browser
        b.Login("manager", "manager")
        ' The query string names the table and the category shown in lblHeader. Adding &AliasID
        ' opens an existing field.
        Dim link = "Maintenance/UDFMgmtForm.aspx?tableid=paymentterms&ctgid=Financials&subctgid=Payment%20Terms"
        b.Get(link)
        Assert.Equal("Financials", b.Text("lblHeader"))
        Dim field = Unique("Tag")
        ' An empty description is refused before anything is saved.
        b.Click("btnSave", Fields("txtAlias", field, "txtDescription", "", "txtTypeSize", "20"))
        Assert.Equal("No description: Please enter a description.", Alert(b))
        b.Click("btnSave", Fields("txtAlias", field, "txtDescription", "Shelf " & field, "txtTypeSize", "20"))
        Assert.Equal("Saved!: Record Successfully Saved!", Alert(b))
        Try
            Dim row = Db.Table("select descr, datatype, typeSize, validationType, isActive from oudf where tableID = 'paymentterms' and aliasID = @p0", field).Rows(0)
            ' Data type A and validation N are stored although neither was posted. Alongside the
            ' row, a varchar(20) column named U_ plus the alias is added to paymentterms.
            Assert.Equal({"Shelf " & field, "A", "20", "N", "1"}, {row(0).ToString(), row(1).ToString(), row(2).ToString(), row(3).ToString(), row(4).ToString()})
            Assert.Equal("varchar(20)", CStr(Db.Table("show columns from paymentterms like 'U_" & field & "'").Rows(0)("Type")))

            b.Click("btnEdit")
            b.Click("btnSave", Fields("txtDescription", "Bin " & field))
            Assert.Equal("Bin " & field, CStr(Db.Scalar("select descr from oudf where tableID = 'paymentterms' and aliasID = @p0", field)))
            b.Get(link & "&AliasID=" & field)
            Assert.Equal("Bin " & field, b.Text("txtDescription"))

            b.Get(link)
            ' The same alias on the same table is refused.
            b.Click("btnSave", Fields("txtAlias", field, "txtDescription", "Again", "txtTypeSize", "20"))
            Assert.Equal("Alias exists: Alias already exists in table", Alert(b))

            Dim terms = "PT" & field
            b.Get("Financials/PaymentTermsListForm.aspx")
            b.Click("btnNewItem")
            ' The payment terms form shows the new field, labelled with its current description.
            Assert.Contains("Bin " & field, b.Text("lblU_" & field))
            b.Click("btnPost", Fields("txtPaymentTermsCode", terms, "txtStartMonths", "0", "txtStartDays", "30", "txtNoOfInstallments", "1", "txtU_" & field, "Blue"))
            ' The value posted through txtU_ plus the alias is stored in the matching column of
            ' the new row.
            Assert.Equal("Blue", CStr(Db.Scalar("select U_" & field & " from paymentterms where paymentTypeCode = @p0", terms)))
        Finally
            ' Cleanup only deactivates the field's row. The added column stays on the table.
            Db.Execute("update oudf set isActive = 0 where aliasID = @p0", field)
        End Try
    End Sub

    <Fact>
    Public Sub TheUDFTableListAddsAFieldToADocumentTableAndOpensItAgain()
        Dim b As New Browser
        b.Login("manager", "manager")
        Assert.Contains("href=""/QPortal/Maintenance/UDFMgmtTblListForm.aspx""", b.Html)
        b.Get("Maintenance/UDFMgmtTblListForm.aspx")
        ' The href is HTML-encoded, so it is decoded before use. The "&" after the table id also
        ' matches the start of "&amp;".
        Dim add = Regex.Match(b.Html, "href=""(UDFMgmtForm\.aspx\?tableid=apcreditmemoh&[^""]*)"">Add New Field<")
        Assert.True(add.Success, "no add link for apcreditmemoh")
        b.Get("Maintenance/" & Net.WebUtility.HtmlDecode(add.Groups(1).Value))
        Assert.Equal("Purchasing", b.Text("lblHeader"))
        Dim field = Unique("Ref")
        b.Click("btnSave", Fields("txtAlias", field & "-1", "txtDescription", "Vessel " & field, "txtTypeSize", "15"))
        ' A hyphen in the alias is refused.
        Assert.Equal("Special Characters found.: Alias can only accept Alpha and Numeric values.", Alert(b))
        Try
            b.Click("btnSave", Fields("txtAlias", field, "txtDescription", "Vessel " & field, "txtTypeSize", "15"))
            Assert.Equal("Saved!: Record Successfully Saved!", Alert(b))
            b.Click("btnCancel")
            ' After Cancel, the saved field is listed as a link reading "U_" plus alias, " - ",
            ' and the description.
            Dim open = Regex.Match(b.Html, "href=""([^""]*)"">U_" & field & " - Vessel " & field & "<")
            Assert.True(open.Success, field & " is not in the list")
            b.Get("Maintenance/" & Net.WebUtility.HtmlDecode(open.Groups(1).Value))
            Assert.Equal({field, "Vessel " & field, "15"}, {b.Text("txtAlias"), b.Text("txtDescription"), b.Text("txtTypeSize")})
            b.Get("Maintenance/" & Net.WebUtility.HtmlDecode(add.Groups(1).Value))
            ' Choosing data type D posts back first, and the save follows with structure T and no
            ' type size posted.
            b.PostBack("ddlDataType", "", Fields("ddlDataType", "D"))
            b.Click("btnSave", Fields("txtAlias", field & "T", "txtDescription", "Sailing " & field, "ddlStructure", "T"))
            b.Get("Maintenance/" & Net.WebUtility.HtmlDecode(add.Groups(1).Value) & "&AliasID=" & field & "T")
            ' Reads the structure drop-down's current value through its full field name.
            Assert.Equal("T", b.FormFields()(b.FieldName("ddlStructure")))
        Finally
            Db.Execute("delete from oudf where aliasID in (@p0, @p1)", field, field & "T")
            ' Cleanup removes both field rows and both columns this test may have added.
            Db.Execute("alter table apcreditmemoh drop column if exists U_" & field & ", drop column if exists U_" & field & "T")
        End Try
    End Sub

    <Fact>
    Public Sub TwoFieldsAddedToOneTableGetTheirOwnFieldIDs()
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Get("Maintenance/UDFMgmtForm.aspx?tableid=department&ctgid=Master%20Data&subctgid=Departments")
        Dim first = Unique("A"), second = Unique("B")
        Try
            b.Click("btnSave", Fields("txtAlias", first, "txtDescription", first, "ddlValidationType", "V", "txtTypeSize", "10"))
            ' btnAdd clears the form for a second field in the same page session. Both saves must
            ' then get distinct fieldIDs.
            b.Click("btnAdd")
            b.Click("btnSave", Fields("txtAlias", second, "txtDescription", second, "ddlValidationType", "V", "txtTypeSize", "10"))
            Assert.Equal("Saved!: Record Successfully Saved!", Alert(b))
            Dim ids = Db.Table("select fieldID from oudf where tableID = 'department' and aliasID in (@p0, @p1)", first, second)
            Assert.Equal(2, ids.Rows.Count)
            Assert.NotEqual(ids.Rows(0)(0), ids.Rows(1)(0))
        Finally
            Db.Execute("delete from oudf where aliasID in (@p0, @p1)", first, second)
            Db.Execute("alter table department drop column if exists U_" & first & ", drop column if exists U_" & second)
        End Try
    End Sub

    ''' <summary>A sales order draft that needs approval in two stages, requested as the document form's
    ''' For Approval does (QCore.UserAccess.SendNotification writes the same rows): returns the users
    ''' requester, first approver, second approver and the draft number.</summary>
    Private Shared Function RequestApproval() As String()
        ' All three users get role 1 and password pw1, which Decide and the tests log in with.
        Dim requester = StartTests.NewUser(1, "pw1")
        Dim first = StartTests.NewUser(1, "pw1")
        Dim second = StartTests.NewUser(1, "pw1")
        Dim draft = Unique("D-")
        Dim idOf = Function(u As String) CInt(Db.Scalar("select userid from users where usercd = @p0", u))
        Db.Execute("insert into apptemp (name, objType, isActive) values ('SO approval', 34, 1)")
        ' Reads back the template just inserted as the highest code.
        Dim wtm = CInt(Db.Scalar("select max(wtmCode) from apptemp"))
        Db.Execute("insert into apptemp1 (WtmCode, UserID) values (@p0, @p1)", wtm, idOf(requester))
        ' Stage S1 sorts before S2, and each stage needs one approval or one rejection.
        Db.Execute("insert into apptemp2 (wtmCode, wstcode, sortID, MaxReqr, MaxRejReqr) values (@p0, 'S1', 1, 1, 1), (@p0, 'S2', 2, 1, 1)", wtm)
        Db.Execute("insert into apptemp3 (wtmCode, wstCode, UserID) values (@p0, 'S1', @p1), (@p0, 'S2', @p2)", wtm, idOf(first), idOf(second))
        Db.Execute("insert into salesorderh (transNo, draftNo, status, approvalStat, transdate) values ('', @p0, 'Draft', 1, curdate())", draft)
        ' The cast makes the maximum numeric, so a highest code of 41 gives 42. With no rows,
        ' ifnull turns the null into 0 and the new code is 1.
        Dim wdd = CLng(Db.Scalar("select ifnull(max(cast(wddCode as unsigned)),0) + 1 from appstatus"))
        Db.Execute("insert into appstatus (wddCode, objType, transNo, wtmCode, CurrStep, status, fromuserID, MaxReqr, MaxRejReqr, dtadded) " &
                   "values (@p0, 34, @p1, @p2, 'S1', 'P', @p3, 1, 1, now())", wdd, draft, wtm, idOf(requester))
        Db.Execute("insert into alertnotification (AlertType, Priority, Subject, UserText, fromUsercd, dtAdded, isOpened, toUserCd, IsActive, fromModuleID, transNo, wddCode) " &
                   "values ('M', 'M', 'Request for Approval', 'Please approve.', @p0, now(), 0, @p1, 1, 34, @p2, @p3)", requester, first, draft, wdd)
        ' The order of the returned users and draft number is the indexing r(0) to r(3) that the
        ' tests use.
        Return {requester, first, second, draft}
    End Function

    ''' <summary>The approver opens the request from the master's messages and takes a decision.</summary>
    Private Shared Function Decide(approver As String, draft As String, decision As String) As Browser
        Dim b As New Browser
        b.Login(approver, "pw1")
        ' The approver must have exactly one message, the request.
        Assert.Equal("1", b.Text("lblNoOfMessage"))
        Dim code = CStr(Db.Scalar("select max(code) from alertnotification where toUsercd = @p0", approver))
        Assert.Contains("LoadMessage(""" & code & """)", b.Html)
        b.Click("btnShowMessage", Fields("txtAlertCode", code))
        ' The first alternative matches the call with HTML-encoded quotes and fills groups 1 and
        ' 2. The second matches raw quotes and fills groups 3 and 4. The next two lines take
        ' whichever pair succeeded.
        Dim request = Regex.Match(b.Html, "LoadForApproval\(&quot;(\w+)&quot;, &quot;(\d+)&quot;\)|LoadForApproval\(""(\w+)"", ""(\d+)""\)")
        Assert.True(request.Success, "no approval link in the message")
        Dim table = If(request.Groups(1).Success, request.Groups(1).Value, request.Groups(3).Value)
        Dim wdd = If(request.Groups(2).Success, request.Groups(2).Value, request.Groups(4).Value)
        Assert.Equal("salesorderh", table)

        b.Click("btnShowApproval", Fields("txtobjType", table, "txtWddCode", wdd))
        Assert.Equal("Sales Order", b.Text("txtDocument"))
        Assert.Equal("Pending", b.Text("txtDocStatus"))
        Assert.Equal(draft, b.Text("txtDocTransNo"))
        ' The decision letters used are A, R, E and P. The appstatus row must then carry the
        ' chosen letter as its status.
        b.Click("btnDecision", Fields("txtobjType", table, "txtWddCode", wdd, "cboDecision", decision, "txtApprovalRemarks", "Decided " & decision))
        Assert.Equal(decision, CStr(Db.Scalar("select status from appstatus where wddCode = @p0", wdd)))
        Return b
    End Function

    <Fact>
    Public Sub ADraftIsApprovedStageByStageAndTheRequesterIsTold()
        Dim r = RequestApproval()
        Decide(r(1), r(3), "A")
        ' After the first stage, approvalStat stays 1. The second approver's message must point at
        ' the appstatus row now on step S2.
        Assert.Equal(1, CInt(Db.Scalar("select approvalStat from salesorderh where draftNo = @p0", r(3))))
        Assert.Equal("S2", CStr(Db.Scalar("select a.CurrStep from appstatus a join alertnotification n on n.wddcode = a.wddCode " &
                                           "where n.toUsercd = @p0 and a.transNo = @p1", r(2), r(3))))

        Decide(r(2), r(3), "A")
        ' After the last stage approves, approvalStat becomes 2 and the requester gets one message
        ' about the approval.
        Assert.Equal(2, CInt(Db.Scalar("select approvalStat from salesorderh where draftNo = @p0", r(3))))
        Dim requester As New Browser
        requester.Login(r(0), "pw1")
        Assert.Equal("1", requester.Text("lblNoOfMessage"))
        Assert.Contains("Re: Request for Approval (Approved)", requester.Html)
        Assert.Equal(r(3), CStr(Db.Scalar("select transNo from alertnotification where toUsercd = @p0", r(0))))
    End Sub

    <Fact>
    Public Sub ARejectedOrSentBackDraftIsMarkedSo()
        Dim r = RequestApproval()
        Decide(r(1), r(3), "R")
        ' A rejection sets approvalStat to 3. The expected subject ends with a space, and the
        ' second approver gets no message.
        Assert.Equal(3, CInt(Db.Scalar("select approvalStat from salesorderh where draftNo = @p0", r(3))))
        Assert.Equal("Re: Request for Approval (Denied) ", CStr(Db.Scalar("select subject from alertnotification where toUsercd = @p0", r(0))))
        Assert.Equal(0, CInt(Db.Scalar("select count(*) from alertnotification where toUsercd = @p0", r(2))))

        r = RequestApproval()
        Decide(r(1), r(3), "E")
        ' A send-back for edit sets approvalStat to 4 and gives the requester a "For Edit"
        ' subject.
        Assert.Equal(4, CInt(Db.Scalar("select approvalStat from salesorderh where draftNo = @p0", r(3))))
        Assert.Equal("Re: Request for Approval (For Edit) ", CStr(Db.Scalar("select subject from alertnotification where toUsercd = @p0", r(0))))
    End Sub

    <Fact>
    Public Sub APendingDecisionLeavesTheDraftPending()
        Dim r = RequestApproval()
        Decide(r(1), r(3), "P")
        ' A pending decision keeps approvalStat at 1 and sends a message to neither the requester
        ' nor the second approver.
        Assert.Equal(1, CInt(Db.Scalar("select approvalStat from salesorderh where draftNo = @p0", r(3))))
        Assert.Equal(0, CInt(Db.Scalar("select count(*) from alertnotification where toUsercd in (@p0, @p1)", r(0), r(2))))
    End Sub

    <Fact>
    Public Sub TheMessagesListOpensTheLinkedDocument()
        Dim user = StartTests.NewUser(1, "pw1")
        Dim invoice = Unique("ARI-")
        ' The row is inserted directly. Only its subject and its transNo link it to an invoice.
        Db.Execute("insert into alertnotification (subject, UserText, fromUsercd, toUsercd, dtAdded, isOpened, IsActive, transNo) " &
                   "values ('AR Invoice', 'Invoice ready.', 'manager', @p0, now(), 0, 1, @p1)", user, invoice)
        Dim b As New Browser
        b.Login(user, "pw1")
        b.Get("Maintenance/MessagesListForm.aspx")
        Assert.Contains(invoice, b.Html)
        b.PostBack("lnkDocument", "")
        ' The document link is expected to open the AR invoice form in a new window.
        Assert.Contains("window.open('../../QPortal/Sales/ARInvoiceForm.aspx','_blank')", b.Html)
    End Sub
End Class
