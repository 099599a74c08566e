Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Service management and the retail point of sale: equipment cards and the home page's PMs due, service
''' calls, contract templates and service contracts, itineraries, teams, vehicles, PM sets, repair services,
''' cash sales, exchanges, refunds, the returns list and the POS print slip.
''' </summary>
Public Class ServiceTests

#Region "Helpers"
    Private Shared Function Manager() As Browser
        Dim b As New Browser
        b.Login("manager", "manager")
        Return b
    End Function

    ''' <summary>Selects the row of grid <paramref name="grid"/> that shows <paramref name="key"/>, as its Select link does.</summary>
    Private Shared Sub SelectRow(b As Browser, grid As String, key As String)
        ' Scans the page's table rows one by one; Singleline lets a row's markup span several
        ' lines, and the lazy match stops each row at its first closing tag, so nested tables are
        ' not swallowed into one huge row.
        For Each row As Match In Regex.Matches(b.Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            ' The grid's Select link carries a postback call such as
            ' __doPostBack('...$gvList','Select$3'); the quotes may arrive as plain apostrophes or
            ' HTML-encoded &#39;, so both forms are accepted, and group 3 captures the row index.
            Dim sel = Regex.Match(row.Value, "\$" & grid & "(&#39;|')\s*,\s*(&#39;|')Select\$(\d+)")
            ' Only rows that carry this grid's Select link and whose markup contains the key
            ' qualify. The first qualifying row in page order wins, so the key should not also
            ' occur in an earlier row of the same grid.
            If sel.Success AndAlso row.Value.Contains(key) Then
                ' Posts back exactly as the link would, with the grid as event target and Select$n
                ' as argument, for example Select$3 for the row whose link named 3.
                b.PostBack(grid, "Select$" & sel.Groups(3).Value)
                Return
            End If
        Next
        ' Failing with an xunit exception makes the calling test stop with a message that names
        ' the missing key and the grid, instead of going on with a page that never changed.
        Throw New Xunit.Sdk.XunitException("no row " & key & " in " & grid)
    End Sub

    ''' <summary>The row check boxes (chkRow) of a search grid, all ticked.</summary>
    Private Shared Function TickAll(b As Browser, grid As String) As Dictionary(Of String, String)
        ' Keyed by field name, so a name that occurs twice in the markup is sent once; a grid with
        ' no check boxes gives an empty dictionary, and the click then sends no rows.
        Dim d As New Dictionary(Of String, String)
        ' Matches names that contain $grid$ and end in $chkRow, the naming ASP.NET gives a check
        ' box nested in a row of that grid.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$" & grid & "\$[^""]*\$chkRow)""")
            ' "on" is the value a browser posts for a ticked check box that has no value attribute
            ' of its own.
            d(m.Groups(1).Value) = "on"
        Next
        Return d
    End Function

    ''' <summary>The heading and text a page shows through the master's AlertMessage.</summary>
    Private Shared Function Alert(b As Browser) As String
        ' Finds the first AlertMessage(heading, text) call in the page; each argument may be
        ' single- or double-quoted, and its quotes stay inside the captured groups.
        Dim m = Regex.Match(b.Html, "AlertMessage\(('[^']*'|""[^""]*"")\s*,\s*('[^']*'|""[^""]*"")\)")
        ' Joins heading and text with a space, with their quotes kept, so callers check with
        ' Assert.Contains. A page that shows no alert gives an empty string, and those checks then
        ' fail.
        Return If(m.Success, m.Groups(1).Value & " " & m.Groups(2).Value, "")
    End Function

    ''' <summary>
    ''' Each customer's names are derived from its code: code X gets "Customer X", "Ship X" and
    ''' "Bill X", and the tests later assert exactly these strings on the forms and in the rows.
    ''' </summary>
    Private Shared Function NewCustomer() As String
        Dim c = Code("SC")
        ' The parameters @p0 to @p3 take the values after the SQL in order. The fixed mobile
        ' number is the one the equipment card test expects in its telephone box.
        Db.Execute("insert into customer (code, customerName, isActive, mobileNo, U_shipToAddress, U_BillToAddress, dtAdded) " &
                   "values (@p0, @p1, 1, '0917 555', @p2, @p3, now())", c, "Customer " & c, "Ship " & c, "Bill " & c)
        Return c
    End Function

    ''' <summary>An item and an equipment card for it with every field the card form reads, as the form itself saves one.</summary>
    Private Shared Function NewCard(customer As String, serial As String, item As String) As String
        ' The item row comes first, so the card's itemCode names an item that exists and is
        ' active.
        Db.Execute("insert into item (itmcode, itmnme, isactive) values (@p0, @p1, 1)", item, "Item " & item)
        ' Columns the form reads get empty strings or '0' rather than null, status 'A' and
        ' isActive 1, so the card opens in the form like one the form saved itself.
        Db.Execute("insert into equipmentcard (customerCode, custmrName, contactCod, manufSN, internalSN, warranty, itemCode, itemName, " &
                   "itemGroup, cntctPhone, street, block, building, zip, city, country, state, instLction, status, technician, territory, " &
                   "isActive, dtAdded, addedByUser) values (@p0, @p1, '0', '', @p2, 'N', @p3, @p4, '0', '', '', '', '', '', '', '', '', '', " &
                   "'A', '', '', 1, now(), 'manager')", customer, "Customer " & customer, serial, item, "Item " & item)
        ' Returns the card's insID as text. If the same serial was inserted more than once, the
        ' highest id, the newest card, is the one returned.
        Return CStr(Db.Scalar("select max(insID) from equipmentcard where internalSN=@p0", serial))
    End Function

    ''' <summary>A new customer's equipment card of <paramref name="serial"/>, and a service call posted for it from the card's Add Service Call.</summary>
    Private Shared Function PostCallFromNewCard(serial As String, subject As String) As Browser
        ' The item code is "IT" followed by the serial; later tests assert it on the call and on
        ' the contract lines.
        NewCard(NewCustomer(), serial, "IT" & serial)
        Dim b = Manager()
        ' After Find the browser shows the card itself, as the card-form fields read after it in
        ' other tests show, so its Add Service Call button is on the page.
        Find(b, "Service/EquipmentCardListForm.aspx", serial)
        ' The call form opens with the card's customer already filled in, so no customer search is
        ' needed before the post.
        b.Click("btnAddService")
        ' Problem type "1" is sent because a call without a problem type is refused; the caller
        ' checks the alert and the saved row.
        b.Click("btnPost", Fields("txtSubject", subject, "cboProblemType", "1"))
        Return b
    End Function

    ''' <summary>The service contract list's New, with customer <paramref name="customer"/> taken from the search.</summary>
    Private Shared Function NewContract(customer As String) As Browser
        ' The list's New button is btnNewBranch, and the customer is found by its name "Customer
        ' X" and then selected by its code.
        Dim b = Manager()
        b.Get("Service/ServiceContractListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", "Customer " & customer))
        SelectRow(b, "gvCustomerList", customer)
        ' The returned browser is on the new, still unsaved contract; each caller adds dates and
        ' the other fields and posts it.
        Return b
    End Function

    ''' <summary>
    ''' The user code is lower-cased; the same code is stored as usercd and returned, so tests use
    ''' it both for login and for lookups in users.
    ''' </summary>
    Private Shared Function NewUser(roleID As Integer, Optional department As String = "") As String
        Dim u = Code("u").ToLower()
        ' The password 'pw' is stored through aes_encrypt, and the home page test signs in with
        ' exactly that password. Branch is '000', and the role id and optional department pick
        ' which lists the user appears in.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd) " &
                   "values (@p0, @p1, '000', @p2, @p3, 0, 0, aes_encrypt('pw', 'YOUR_ENCRYPTION_KEY'))", u, "User " & u, department, roleID)
        Return u
    End Function

    Private Shared Function NewCall(customer As String, subject As String) As String
        ' Status '0' is the value a call posted from the form has, as the first service call test
        ' asserts, so these calls look like fresh open calls to the pages.
        Db.Execute("insert into servicecall (customerCode, customerName, subject, status, dtAdded, addedByUser) values (@p0, @p1, @p2, '0', now(), 'manager')",
                   customer, "Customer " & customer, subject)
        ' The id is read back as the highest callID for the subject, so two calls sharing a
        ' subject give the newer one.
        Return CStr(Db.Scalar("select max(callID) from servicecall where subject=@p0", subject))
    End Function

    Private Shared Function NewPayType() As String
        Dim p = Code("PT")
        ' Hold 0 and Type 'C' make an active pay type that the sale, exchange and refund forms can
        ' offer in their pay-type lists.
        Db.Execute("insert into paytype (paycd, paynm, hold, Type) values (@p0, @p1, 0, 'C')", p, "Pay " & p)
        Return p
    End Function

    ''' <summary>A piece in stock (osri), its own item code being its serial, as the POS pages read it.</summary>
    Private Shared Function NewPiece(Optional price As Integer = 0, Optional sold As Boolean = False) As String
        Dim t = Code("TG")
        ' The item's SRP is the price the exchange page shows for a replacement piece, for example
        ' 1500 shown as "1,500.00".
        Db.Execute("insert into item (itmcode, itmnme, isactive, SRP) values (@p0, @p1, 1, @p2)", t, "Ring " & t, price)
        ' Item code and serial are the same value. Status 0 marks a piece in stock and 1 one that
        ' is sold, matching what the sale, exchange and refund tests read back after posting.
        Db.Execute("insert into osri (itemcode, serialNo, status, brcode, qty) values (@p0, @p0, @p1, '000', 1)", t, If(sold, 1, 0))
        Return t
    End Function

    ''' <summary>A posted cash sale of <paramref name="piece"/>, as the cash sales page leaves one.</summary>
    Private Shared Function Sold(piece As String, payType As String) As String
        ' The sale's transaction number is returned; the repair, exchange and refund pages find
        ' this sale again by the piece's serial.
        Dim t = Code("IS")
        ' A posted header in branch '000' whose document total 900 equals the one line below;
        ' plan, SIM card and customer name are set so the pages that show the sale have values to
        ' display.
        Db.Execute("insert into invh (transNo, brcode, brcust, status, invno, orno, transDate, paytype, saleper, custno, custname, custadd, plan, simcard, custEmail, remarks, docttl, discountApprovedBy) " &
                   "values (@p0, '000', '000', 'Posted', @p1, @p2, '2026-11-02', @p3, '', @p4, @p5, '', 'Plan A', 'SIM 1', '', '', 900, '')",
                   t, "INV" & t, "OR" & t, payType, "CU" & t, "Buyer " & t)
        ' One line of quantity 1 at price 1000 less a discount of 100, so the line total is 900;
        ' the exchange return total and the refund total both come out as "900.00" from it.
        Db.Execute("insert into invl (transNo, brcode, usercd, serno, itemcd, itemnm, qty, price, discount, linettl, vatamt) " &
                   "values (@p0, '000', 'manager', @p1, @p1, @p2, 1, 1000, 100, 900, 803.57)", t, piece, "Ring " & piece)
        Return t
    End Function
#End Region

#Region "Equipment cards"
    <Fact>
    Public Sub EquipmentCardIsCreatedWithCustomerItemAndPMScheduleAndListed()
        ' The customer is looked up by its code on the card form, unlike the contract form, where
        ' it is searched by name.
        Dim c = NewCustomer()
        Dim item = Code("EI")
        Db.Execute("insert into item (itmcode, itmnme, isactive) values (@p0, @p1, 1)", item, "Printer " & item)
        Dim serial = Code("SN")
        Dim b = Manager()
        b.Get("Service/EquipmentCardListForm.aspx")
        b.Click("btnNewBranch")
        ' btnNewBranch on the list moves the browser to the blank card form.
        Assert.EndsWith("/Service/EquipmentCardForm.aspx", b.Url)
        ' the customer comes from the searchCustomer procedure, with the customer's address and phone
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", c))
        SelectRow(b, "gvCustomerList", c)
        ' Selecting the customer fills the code, the location from the ship address and the
        ' telephone from the mobile number, all written by NewCustomer.
        Assert.Equal(c, b.Text("txtBpCode"))
        Assert.Equal("Ship " & c, b.Text("txtLocation"))
        Assert.Equal("0917 555", b.Text("txtTelephone"))
        b.Click("btnSearchItem", Fields("txtSearchItem", item))
        SelectRow(b, "gvItemList", item)
        Assert.Equal("Printer " & item, b.Text("txtItemName"))
        ' Dates are typed month first; the asserts below find 15 January and 15 July stored, so
        ' the form reads them as MM/dd/yyyy.
        b.Click("btnPost", Fields("txtSerialNo", serial, "txtMfrSerialNo", "MF" & serial, "txtFirstPM", "01/15/2027", "txtSecondPM", "07/15/2027"))
        ' The save is only checked through the alert; the row itself is verified after the page is
        ' reopened.
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' opened again in the same session, the page shows the card it has just saved
        b.Get("Service/EquipmentCardForm.aspx")
        ' A 200 status shows the reopened page loads without an error in the same session.
        Assert.Equal(200, CInt(b.Status))
        Assert.Equal(serial, b.Text("txtSerialNo"))
        Dim row = Db.Table("select * from equipmentcard where internalSN=@p0", serial).Rows(0)
        Assert.Equal(c, row("customerCode"))
        Assert.Equal(item, row("itemCode"))
        Assert.Equal(New Date(2027, 1, 15), CDate(row("dtFirstPM")))
        Assert.Equal(New Date(2027, 7, 15), CDate(row("dtSecondPM")))
        ' A PM date left blank is stored as null, not as some default date.
        Assert.True(IsDBNull(row("dtThirdPM")))

        ' Opening the card again through the list search shows the manufacturer serial typed on
        ' the form was saved and is shown.
        Find(b, "Service/EquipmentCardListForm.aspx", serial)
        Assert.Equal("MF" & serial, b.Text("txtMfrSerialNo"))
        ' a service call for the card starts with its customer
        b.Click("btnAddService")
        Assert.EndsWith("/Service/ServiceCallForm.aspx", b.Url)
        ' The call form inherits the card's customer code and name, built by NewCustomer as
        ' "Customer " plus the code.
        Assert.Equal(c, b.Text("txtBpCode"))
        Assert.Equal("Customer " & c, b.Text("txtBpName"))
    End Sub

    <Fact>
    Public Sub EquipmentCardNeedsAnItemAndIsUpdatedWhenEdited()
        Dim c = NewCustomer()
        Dim serial = Code("SN")
        Dim b = Manager()
        b.Get("Service/EquipmentCardListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", c))
        SelectRow(b, "gvCustomerList", c)
        ' Posting with a customer and serial but no item must be refused, and the count below
        ' proves no row was written.
        b.Click("btnPost", Fields("txtSerialNo", serial))
        Assert.Contains("Please select an item.", Alert(b))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from equipmentcard where internalSN=@p0", serial)))
        ' The item code and name are posted straight into their boxes, without the item search;
        ' that is enough for the save.
        b.Click("btnPost", Fields("txtSerialNo", serial, "txtItemcode", "IT" & serial, "txtItemName", "Item " & serial))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Find(b, "Service/EquipmentCardListForm.aspx", serial)
        ' Edit turns the opened card editable, so the next post updates it rather than adding a
        ' second card.
        b.Click("btnEdit")
        b.Click("btnPost", Fields("txtTechician", "Tech " & serial, "cboStatus", "L"))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' Still one card with the serial, so the edit updated the existing row instead of
        ' inserting another.
        Assert.Equal(1L, CLng(Db.Scalar("select count(*) from equipmentcard where internalSN=@p0", serial)))
        Dim row = Db.Table("select * from equipmentcard where internalSN=@p0", serial).Rows(0)
        Assert.Equal("Tech " & serial, row("technician"))
        Assert.Equal("L", row("status"))
        ' The edit records the user who changed the card.
        Assert.Equal("manager", row("lastModifiedByUser"))
    End Sub

    <Fact>
    Public Sub EquipmentCardDateAndTextCustomFieldsAreSavedAndShown()
        Dim c = NewCustomer()
        ' Four generated codes: the serial and the aliases of a date, a text and a numeric custom
        ' field.
        Dim serial = Code("SN"), installed = Code("D"), note = Code("T"), units = Code("N")
        ' The custom columns are real table columns named U_ plus the alias, with date, text and
        ' decimal types.
        Db.Execute("alter table equipmentcard add column U_" & installed & " datetime null, add column U_" & note & " varchar(50) null, add column U_" & units & " decimal(19,6) null")
        ' Each oudf row describes one column of equipmentcard. The field ids are a random start
        ' from 1000 to 99998 plus 0, 1 and 2, so the three rows get consecutive ids, and data
        ' types D, T and N decide how the form validates and stores each box.
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values " &
                   "('equipmentcard', @p1, @p0, 'Installed', 'D', 'D', '10', 'N', 1), ('equipmentcard', @p1 + 1, @p2, 'Note', 'T', 'R', '50', 'N', 1), " &
                   "('equipmentcard', @p1 + 2, @p3, 'Units', 'N', 'R', '10', 'N', 1)", installed, New Random().Next(1000, 99999), note, units)
        ' The schema change outlives this test, so the Finally block removes the oudf rows and
        ' drops the columns even when an assertion fails.
        Try
            Dim b = Manager()
            b.Get("Service/EquipmentCardListForm.aspx")
            b.Click("btnNewBranch")
            b.Click("btnSearchCustomer", Fields("txtSearchCustomer", c))
            SelectRow(b, "gvCustomerList", c)
            ' Each custom field's box is named txtU_ plus its alias; the date is typed year first
            ' here, unlike the month-first PM dates.
            b.Click("btnPost", Fields("txtSerialNo", serial, "txtItemcode", "IT" & serial, "txtItemName", "Item " & serial, "txtU_" & installed, "2027-03-01", "txtU_" & note, "north wing", "txtU_" & units, "3"))
            Assert.Contains("Record Successfully Saved!", Alert(b))
            Assert.Equal(New Date(2027, 3, 1), CDate(Db.Scalar("select U_" & installed & " from equipmentcard where internalSN=@p0", serial)))
            Assert.Equal("north wing", Db.Scalar("select U_" & note & " from equipmentcard where internalSN=@p0", serial))
            Find(b, "Service/EquipmentCardListForm.aspx", serial)
            ' The reopened card shows the stored date in the same year-month-day form it was typed
            ' in.
            Assert.Equal("2027-03-01", b.Text("txtU_" & installed))
            b.Click("btnEdit")
            ' Editing only the date box updates the date column; the other custom fields come back
            ' from the page as they were shown.
            b.Click("btnPost", Fields("txtU_" & installed, "2027-04-01"))
            Assert.Equal(New Date(2027, 4, 1), CDate(Db.Scalar("select U_" & installed & " from equipmentcard where internalSN=@p0", serial)))
            Find(b, "Service/EquipmentCardListForm.aspx", serial)
            b.Click("btnEdit")
            ' An empty number counts as not numeric: the post is refused as a whole, so the note
            ' typed together with it stays "north wing".
            b.Click("btnPost", Fields("txtU_" & note, "south wing", "txtU_" & units, ""))
            Assert.Contains("Please enter a valid numeric value for Units", Alert(b))
            Assert.Equal("north wing", Db.Scalar("select U_" & note & " from equipmentcard where internalSN=@p0", serial))
        Finally
            ' Rows first, then columns, so no oudf row is left describing a column that no longer
            ' exists.
            Db.Execute("delete from oudf where aliasID in (@p0, @p1, @p2)", installed, note, units)
            Db.Execute("alter table equipmentcard drop column U_" & installed & ", drop column U_" & note & ", drop column U_" & units)
        End Try
    End Sub

    <Fact>
    Public Sub HomePageListsPMsDueThisWeekForTheServiceDepartmentAndOpensTheCard()
        Dim c = NewCustomer()
        Dim dueSerial = Code("SN")
        Dim laterSerial = Code("SN")
        NewCard(c, dueSerial, "IT" & dueSerial)
        NewCard(c, laterSerial, "IT" & laterSerial)
        ' The first card's third PM falls two days ahead and the second card's first PM twenty
        ' days ahead; the home page must list only the nearer one.
        Db.Execute("update equipmentcard set dtThirdPM = @p1 where internalSN=@p0", dueSerial, Date.Today.AddDays(2))
        Db.Execute("update equipmentcard set dtFirstPM = @p1 where internalSN=@p0", laterSerial, Date.Today.AddDays(20))
        ' A role 1 user in department SERV sees the PM list on the home page; manager is not used
        ' here.
        Dim user = NewUser(1, "SERV")
        Dim b As New Browser
        b.Login(user, "pw")
        ' Login lands on the home page, which already holds the PM grid.
        Assert.EndsWith("/default.aspx", b.Url)
        Assert.Contains(dueSerial, b.Html)
        Assert.DoesNotContain(laterSerial, b.Html)
        ' The home page grid is gvlist in lower case; selecting its row opens the card of that
        ' serial.
        SelectRow(b, "gvlist", dueSerial)
        Assert.EndsWith("/Service/EquipmentCardForm.aspx", b.Url)
        Assert.Equal(dueSerial, b.Text("txtSerialNo"))
    End Sub
#End Region

#Region "Service calls"
    <Fact>
    Public Sub ServiceCallWithActivityAndSerialNotifiesApproversAndCloses()
        Dim c = NewCustomer()
        Dim serial = Code("SN")
        Dim card = NewCard(c, serial, "IT" & serial)
        Dim approver = NewUser(1)
        ' The approval template row uses the user's numeric userid, not the user code.
        Dim approverID = CInt(Db.Scalar("select userid from users where usercd=@p0", approver))
        ' A row in apptemp1 under template 102 makes the new user one who receives the call's
        ' notification, checked later in alertnotification.
        Db.Execute("insert into apptemp1 (WtmCode, UserID) values (102, @p0)", approverID)
        ' Finally removes the template row so calls posted by other tests do not notify this user.
        Try
            ' The manager's userid is kept as text because it is posted as a drop-down value and
            ' compared with the stored assignee.
            Dim managerID = CStr(Db.Scalar("select userid from users where usercd='manager'"))
            Dim b = Manager()
            b.Get("Service/ServiceCallListForm.aspx")
            b.Click("btnNewBranch")
            ' customers are searched over the equipment cards (searchCustomerEquipment)
            b.Click("btnSearchCustomer", Fields("txtSearchCustomer", c))
            SelectRow(b, "gvCustomerList", c)
            ' After the customer is chosen, its ship address appears as an option value in the
            ' address list.
            Assert.Contains("value=""Ship " & c & """", b.Html)
            ' Call type, handled-by and the address list, set to the bill address, are posted with
            ' the subject and problem type.
            b.Click("btnPost", Fields("txtSubject", "No power " & c, "cboProblemType", "1", "cboServiceCallType", "2",
                                      "cboHandledBy", managerID, "cboServiceCallCustomerAddress", "Bill " & c))
            Assert.Contains("Record Successfully Saved!", Alert(b))
            Dim callID = b.Text("txtCallID")
            Dim row = Db.Table("select * from servicecall where callID=@p0", callID).Rows(0)
            Assert.Equal(c, row("customerCode"))
            Assert.Equal("Bill " & c, row("customerAddress"))
            Assert.Equal("0", row("status"))
            Assert.Equal(managerID, row("assignee"))
            ' The approver gets a notification whose text is the call id followed by " -
            ' Scheduled.", filed under module 65.
            Assert.Equal(callID & " - Scheduled.", Db.Scalar("select UserText from alertnotification where toUsercd=@p0 and fromModuleID='65'", approver))

            ' btnSaveEdit adds an activity to the call; its schedule date and time are posted as
            ' two boxes.
            b.Click("btnSaveEdit", Fields("cboAssignedTo", managerID, "txtDetials", "Check the board", "txtSchedule", "12/20/2026", "txtScheduleTime", "09:30"))
            ' The two boxes are joined into one value, read back as text: 12/20/2026 and 09:30
            ' give "2026-12-20 09:30:00".
            Assert.Equal("2026-12-20 09:30:00", Db.Scalar("select schedDate from activity where callID=@p0", callID))
            Assert.Contains(">Open<", b.Html)
            ' the serial list offers the customer's cards
            b.Click("cboSSerials", Fields("cboSSerials", card))
            Assert.Equal("IT" & serial, b.Text("txtSItemCode"))
            ' btnSaveEdit2 stores the chosen serial as a line of the call in servicecall_l.
            b.Click("btnSaveEdit2")
            Assert.Equal(serial, Db.Scalar("select internalSN from servicecall_l where callID=@p0", callID))
            Assert.Contains(">" & serial & "<", b.Html)

            b.Get("Service/ServiceCallListForm.aspx")
            b.Click("btnSearch", Fields("txtSearch", "Customer " & c))
            SelectRow(b, "gvList", "No power " & c)
            b.Click("btnEdit")
            ' Status 2 closes the call: the close date is set and the Edit button no longer
            ' appears.
            b.Click("btnPost", Fields("cboStatus", "2"))
            Assert.False(IsDBNull(Db.Scalar("select dtClosed from servicecall where callID=@p0", callID)))
            Assert.DoesNotContain("btnEdit", b.Html)
            ' closed calls leave the list unless they are asked for
            b.Get("Service/ServiceCallListForm.aspx")
            b.Click("btnSearch", Fields("txtSearch", "Customer " & c))
            ' A closed call is left out of the list search by default.
            Assert.DoesNotContain("No power " & c, b.Html)
            ' Ticking chkIncClosed brings closed calls back into the results.
            b.Click("btnSearch", Fields("txtSearch", "Customer " & c, "chkIncClosed", "on"))
            Assert.Contains("No power " & c, b.Html)
        Finally
            Db.Execute("delete from apptemp1 where WtmCode = 102 and UserID = @p0", approverID)
        End Try
    End Sub

    <Fact>
    Public Sub ServiceCallAddedFromAnEquipmentCardKeepsItsSerialAndItemAndIsListedOnTheCard()
        Dim serial = Code("SN")
        Dim b = PostCallFromNewCard(serial, "Jammed " & serial)
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' The call takes the card's internal serial and item code, not just its customer.
        Dim row = Db.Table("select * from servicecall where callID=@p0", b.Text("txtCallID")).Rows(0)
        Assert.Equal(serial, row("internalSN"))
        Assert.Equal("IT" & serial, row("itemCode"))
        Find(b, "Service/EquipmentCardListForm.aspx", serial)
        ' The new call's subject appears on the card form opened again.
        Assert.Contains(">Jammed " & serial & "<", b.Html)
    End Sub

    <Fact>
    Public Sub NewServiceCallOpensAsItselfWhenTheUsersNewestByDateIsAnotherCall()
        Dim serial = Code("SN")
        ' a tie within a second can make another call of the same user the newest by dtAdded
        Dim other = NewCall(NewCustomer(), "Later " & serial)
        ' Moving the other call's dtAdded a day ahead makes it the newest by date; the new call
        ' must still open as itself, not as that one.
        Db.Execute("update servicecall set dtAdded = now() + interval 1 day where callID=@p0", other)
        Try
            Dim b = PostCallFromNewCard(serial, "Fresh " & serial)
            ' The id shown after posting must point to the call just posted, checked here through
            ' its subject.
            Assert.Equal("Fresh " & serial, Db.Scalar("select subject from servicecall where callID=@p0", b.Text("txtCallID")))
        Finally
            ' The far-future call is removed so it cannot become the newest call for other tests.
            Db.Execute("delete from servicecall where callID=@p0", other)
        End Try
    End Sub

    <Fact>
    Public Sub ServiceCallNeedsAProblemTypeAndAnActivityAValidSchedule()
        Dim c = NewCustomer()
        NewCard(c, Code("SN"), Code("IT"))
        Dim b = Manager()
        b.Get("Service/ServiceCallListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", c))
        SelectRow(b, "gvCustomerList", c)
        ' A subject without a problem type is refused, and no call is stored for the customer.
        b.Click("btnPost", Fields("txtSubject", "Noisy " & c))
        Assert.Contains("Please select a problem type.", Alert(b))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from servicecall where customerCode=@p0", c)))
        ' With problem type 2 the call is saved, and its id is taken from the page for the
        ' activity check.
        b.Click("btnPost", Fields("txtSubject", "Noisy " & c, "cboProblemType", "2"))
        Dim callID = b.Text("txtCallID")
        ' A schedule that is not a date is reported in lblNote, not through the alert, and no
        ' activity row is written.
        b.Click("btnSaveEdit", Fields("txtSchedule", "not a date", "txtScheduleTime", "09:30"))
        Assert.Equal("Please enter a valid schedule date.", b.Text("lblNote"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from activity where callID=@p0", callID)))
    End Sub
#End Region

#Region "Contracts"
    <Fact>
    Public Sub ContractTemplateKeepsCoverageDaysWithTheirHours()
        Dim name = Code("TPL")
        Dim b = Manager()
        b.Get("Service/ContractTemplateList.aspx")
        b.Click("btnNewTemplate")
        ' Ticking Monday posts back first; the save then sends the tick again together with
        ' Monday's hours.
        b.Click("chkMonday", Fields("chkMonday", "on"))
        b.Click("btnSave", Fields("chkMonday", "on", "txtName", name, "txtDescription", "Gold cover", "txtMondayStart", "08:00",
                                  "txtMondayEnd", "17:00", "txtDuration", "12", "txtReminder", "2", "chkParts", "on", "cboResolutionTime", "D"))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Dim row = Db.Table("select * from contracttemplate where TmpltName=@p0", name).Rows(0)
        ' Template hours are stored as times; Monday's 08:00 is read back as an 8 hour TimeSpan.
        Assert.Equal(New TimeSpan(8, 0, 0), row("MonStart"))
        ' The parts check box becomes 'Y' in InclParts.
        Assert.Equal("Y", row("InclParts"))
        ' A day left unticked keeps null hours.
        Assert.True(IsDBNull(row("TueStart")))

        b.Get("Service/ContractTemplateList.aspx")
        b.Click("btnSearch", Fields("txtSearch", name))
        SelectRow(b, "gvList", name)
        ' The reopened template shows stored times with seconds, such as "17:00:00".
        Assert.Equal("17:00:00", b.Text("txtMondayEnd"))
        ' The selected value of the resolution drop-down is read from the form's fields by its
        ' short name.
        Assert.Equal("D", b.FormFields()(b.FieldName("cboResolutionTime")))
        b.Click("btnEdit")
        ' The edit adds Tuesday only; Monday's hours and the resolution value must survive the
        ' second save unchanged.
        b.Click("btnSave", Fields("chkTuesday", "on", "txtTuesdayStart", "09:00:00", "txtTuesdayEnd", "12:00:00"))
        row = Db.Table("select * from contracttemplate where TmpltName=@p0", name).Rows(0)
        Assert.Equal("Y", row("TueEnabled"))
        Assert.Equal(New TimeSpan(12, 0, 0), row("TueEnd"))
        Assert.Equal(New TimeSpan(17, 0, 0), row("MonEnd"))
        ' The value chosen in cboResolutionTime is the one stored in ResponsVal.
        Assert.Equal("D", row("ResponsVal"))
    End Sub

    <Fact>
    Public Sub ContractTemplateNeedsANameAndHoursForACheckedDay()
        Dim name = Code("TPL")
        Dim b = Manager()
        b.Get("Service/ContractTemplateList.aspx")
        b.Click("btnNewTemplate")
        ' A template without a name is refused first.
        b.Click("btnSave", Fields("txtDescription", "No name"))
        Assert.Contains("Please enter Warranty Name.", Alert(b))
        ' Friday ticked without a start time is refused by name, so nothing is stored, as the
        ' count below shows.
        b.Click("chkFriday", Fields("chkFriday", "on"))
        b.Click("btnSave", Fields("chkFriday", "on", "txtName", name, "txtDescription", "Friday", "txtDuration", "1", "txtReminder", "1"))
        Assert.Contains("Please enter Start time for Friday.", Alert(b))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from contracttemplate where TmpltName=@p0", name)))
    End Sub

    <Fact>
    Public Sub ServiceContractCoversEquipmentLinesWithTheirDates()
        Dim c = NewCustomer()
        Dim s1 = Code("SN")
        Dim s2 = Code("SN")
        NewCard(c, s1, "IT" & s1)
        NewCard(c, s2, "IT" & s2)
        Dim template = Code("TPL")
        ' The template is inserted directly, only so the contract's template list can offer it.
        Db.Execute("insert into contracttemplate (TmpltName, Description, isActive) values (@p0, 'Cover', 1)", template)
        Dim b = NewContract(c)
        ' Contract dates are typed month first and cover the whole of 2027, and Monday's cover
        ' hours are posted with them.
        b.Click("btnPost", Fields("txtStartDate", "01/01/2027", "txtEndDate", "12/31/2027", "txtDescription", "Contract " & c,
                                  "cboTemplate", template, "chkMonday", "on", "txtMondayStart", "08:00", "txtMondayEnd", "17:00"))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Dim id = b.Text("txtContractNo")
        Dim head = Db.Table("select * from octr where ContractID=@p0", id).Rows(0)
        Assert.Equal(c, head("CstmrCode"))
        Assert.Equal(template, head("CntrcTmplt"))
        ' The contract keeps day hours as text without the colon, "0800", unlike the template's
        ' time columns.
        Assert.Equal("0800", head("MonStart"))

        ' the equipment lines take the contract's dates, then their own
        b.Click("btnEdit")
        ' The search text "IT" matches both cards' item codes, and each card is then selected by
        ' its serial; each selection adds one equipment line.
        b.Click("btnSearchItem", Fields("txtSearchItem", "IT"))
        SelectRow(b, "gvItemList", s1)
        b.Click("btnSearchItem", Fields("txtSearchItem", "IT"))
        SelectRow(b, "gvItemList", s2)
        Dim lines = Db.Table("select * from ctr1 where contractID=@p0 order by line", id)
        Assert.Equal(2, lines.Rows.Count)
        ' A new line takes the contract's end date, 31 December 2027.
        Assert.Equal(New Date(2027, 12, 31), CDate(lines.Rows(1)("EndDate")))
        Dim f As New Dictionary(Of String, String)
        ' Every line's end-date box, whatever its row prefix, is set to 30 June 2027 before
        ' posting.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*txtRowEndDate)""")
            f(m.Groups(1).Value) = "06/30/2027"
        Next
        b.Click("btnPost", f)
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' Both lines now end on 30 June 2027, within the contract's end.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from ctr1 where contractID=@p0 and EndDate='2027-06-30'", id)))

        b.Get("Service/ServiceContractListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", c))
        Assert.Contains("Contract " & c, b.Html)
        ' A posted contract is listed with status Approved.
        Assert.Contains(">Approved<", b.Html)
    End Sub

    <Fact>
    Public Sub ServiceContractOpenedAgainShowsItsRemarksAndKeepsThemThroughEditAndPost()
        Dim c = NewCustomer()
        Dim b = NewContract(c)
        ' Remarks typed on the first post are stored in Remarks2 and must be shown when the
        ' contract is opened again.
        b.Click("btnPost", Fields("txtStartDate", "01/01/2027", "txtEndDate", "12/31/2027", "txtDescription", "Contract " & c, "txtRemarks", "Remark " & c))
        Find(b, "Service/ServiceContractListForm.aspx", c)
        Assert.Equal("Remark " & c, b.Text("txtRemarks"))
        b.Click("btnEdit")
        ' Posting after Edit without touching the remarks must keep them.
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Assert.Equal("Remark " & c, Db.Scalar("select Remarks2 from octr where CstmrCode=@p0", c))
    End Sub

    <Fact>
    Public Sub ServiceContractOffersTheCustomersContactsAndKeepsTheOneChosenThroughEditAndPost()
        Dim c = NewCustomer()
        ' A contact of the customer becomes an option of the contract's contact list.
        Db.Execute("insert into customercontact (customerCode, name, isactive) values (@p0, @p1, 1)", c, "Ana " & c)
        Dim contact = CStr(Db.Scalar("select contactid from customercontact where customerCode=@p0", c))
        Dim b = NewContract(c)
        b.Click("btnPost", Fields("txtStartDate", "01/01/2027", "txtEndDate", "12/31/2027", "txtDescription", "Contract " & c, "cboContactPerson", contact))
        Find(b, "Service/ServiceContractListForm.aspx", c)
        b.Click("btnEdit")
        ' Posting again after Edit must not lose the chosen contact; it is compared with the id
        ' the contact got on insert.
        b.Click("btnPost")
        Assert.Equal(contact, CStr(Db.Scalar("select CntctCode from octr where CstmrCode=@p0", c)))
    End Sub

    <Fact>
    Public Sub ServiceContractLineMustEndWithinTheContract()
        Dim c = NewCustomer()
        Dim s1 = Code("SN")
        NewCard(c, s1, "IT" & s1)
        Dim b = Manager()
        b.Get("Service/ServiceContractListForm.aspx")
        b.Click("btnNewBranch")
        ' Posting a new contract before a customer is chosen is refused.
        b.Click("btnPost", Fields("txtStartDate", "01/01/2027", "txtEndDate", "12/31/2027"))
        Assert.Contains("Please select a customer.", Alert(b))
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", "Customer " & c))
        SelectRow(b, "gvCustomerList", c)
        b.Click("btnPost", Fields("txtStartDate", "01/01/2027", "txtEndDate", "12/31/2027", "txtDescription", "Contract " & c))
        Dim id = b.Text("txtContractNo")
        b.Click("btnEdit")
        b.Click("btnSearchItem", Fields("txtSearchItem", s1))
        SelectRow(b, "gvItemList", s1)
        Dim f As New Dictionary(Of String, String)
        ' The line's end, 31 March 2028, lies after the contract's end, 31 December 2027.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*txtRowEndDate)""")
            f(m.Groups(1).Value) = "03/31/2028"
        Next
        b.Click("btnPost", f)
        Assert.Contains("must not be greater than the end date above", Alert(b))
        ' The refused post leaves the line's stored end at the contract's end.
        Assert.Equal(New Date(2027, 12, 31), CDate(Db.Scalar("select EndDate from ctr1 where contractID=@p0", id)))
    End Sub
#End Region

#Region "Itineraries, teams, vehicles and PM sets"
    <Fact>
    Public Sub ServiceItineraryTakesADriverHisVehicleAndServiceCalls()
        Dim c = NewCustomer()
        ' The driver is a role 16 user; NewUser's code is what the driver list uses as its value.
        Dim driver = NewUser(16)
        Dim plate = Code("PL")
        ' The vehicle row ties the plate to that driver.
        Db.Execute("insert into servicevehicle (driverID, plateNo, plateType) values (@p0, @p1, 'Private')", driver, plate)
        Dim team = Code("TM")
        Db.Execute("insert into serviceteamh (teamName) values (@p0)", team)
        Dim teamID = CStr(Db.Scalar("select teamID from serviceteamh where teamName=@p0", team))
        Dim call1 = NewCall(c, "Install " & c)
        Dim call2 = NewCall(c, "Repair " & c)
        Dim b = Manager()
        b.Get("Service/ServiceIteneraryListForm.aspx")
        b.Click("btnNewBranch")
        ' The new itinerary shows its job order number before it is saved; the test uses it to
        ' find the rows.
        Dim jobOrder = b.Text("txtID")
        ' the vehicles offered are the driver's
        b.Click("cboDriver", Fields("cboDriver", driver))
        Assert.Contains("value=""" & plate & """", b.Html)
        b.Click("btnSave", Fields("cboDriver", driver, "cboTeam", teamID))
        ' Saving with no service call is refused.
        Assert.Contains("Please add a Service Call.", Alert(b))
        b.Click("btnSearchCall", Fields("txtSearchCall", "Customer " & c))
        ' Every call found for the customer is ticked and added to the itinerary.
        b.Click("btnSelect", TickAll(b, "gvCallList"))
        Assert.Contains("Repair " & c, b.Html)
        ' The save sends the plate as well; the header keeps driver, vehicle and team.
        b.Click("btnSave", Fields("cboDriver", driver, "cboTeam", teamID, "cboPlateNo", plate))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Dim head = Db.Table("select * from serviceiteneraryh where joborderNo=@p0", jobOrder).Rows(0)
        Assert.Equal(driver, head("driver"))
        Assert.Equal(plate, head("vehicle"))
        Assert.Equal(teamID, head("teamID"))
        ' Both calls become lines of the job order.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from serviceiteneraryl where joborderNo=@p0 and callID in (@p1, @p2)", jobOrder, call1, call2)))

        b.Get("Service/ServiceIteneraryListForm.aspx")
        Assert.Contains(team, b.Html)
        ' the calls show their job order in the service call list
        b.Get("Service/ServiceCallListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", "Customer " & c))
        ' In the call list, the job order follows the subject after one other column.
        Assert.Matches("Install " & c & "</td><td>[^<]*</td><td>" & jobOrder & "</td>", b.Html)
    End Sub

    <Fact>
    Public Sub ServiceTeamHasItsTechnicians()
        ' Technicians are role 2 and role 7 users; the role 16 user must not be offered.
        Dim tech1 = NewUser(2)
        Dim tech2 = NewUser(7)
        Dim other = NewUser(16)
        Dim name = Code("TM")
        Dim b = Manager()
        b.Get("Service/TeamListForm.aspx")
        b.Click("btnNewBranch")
        ' The team code is proposed when the new form opens, before saving.
        Dim teamID = b.Text("txtCode")
        b.Click("btnSave", Fields("txtName", name))
        ' A team with no technician is refused.
        Assert.Contains("Please add a Technician.", Alert(b))
        ' technicians are the users of roles 2 and 7
        b.Click("btnSearchTech", Fields("txtSearchTech", "User u"))
        Assert.Contains(tech1, b.Html)
        Assert.DoesNotContain(other, b.Html)
        Dim f As New Dictionary(Of String, String)
        ' Only rows whose markup contains one of the two technicians are ticked, so the role 16
        ' user would not be added even if shown.
        For Each row As Match In Regex.Matches(b.Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            Dim chk = Regex.Match(row.Value, "name=""([^""]*\$chkRow)""")
            If chk.Success AndAlso (row.Value.Contains(tech1) OrElse row.Value.Contains(tech2)) Then f(chk.Groups(1).Value) = "on"
        Next
        b.Click("btnSelect", f)
        b.Click("btnSave", Fields("txtName", name))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Assert.Equal(name, Db.Scalar("select teamName from serviceteamh where teamID=@p0", teamID))
        ' Team lines hold userids; the join back to users counts the two technicians by user code.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from serviceteaml l join users u on u.userid = l.userid where l.teamID=@p0 and u.usercd in (@p1, @p2)", teamID, tech1, tech2)))

        b.Get("Service/TeamListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", name))
        SelectRow(b, "gvList", name)
        Assert.Equal(name, b.Text("txtName"))
        ' The reopened team lists its technicians.
        Assert.Contains(tech2, b.Html)
    End Sub

    <Fact>
    Public Sub ServiceTeamAddNewFromAnOpenTeamProposesTheNextCode()
        Dim name = Code("TM")
        Db.Execute("insert into serviceteamh (teamName) values (@p0)", name)
        Dim b = Manager()
        b.Get("Service/TeamListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", name))
        SelectRow(b, "gvList", name)
        b.Click("btnAdd")
        ' Add New on an open team proposes the highest existing team id plus one, for example 41
        ' when 40 is the largest.
        Assert.Equal(CStr(CLng(Db.Scalar("select max(teamID) from serviceteamh")) + 1), b.Text("txtCode"))
    End Sub

    <Fact>
    Public Sub ServiceVehicleHasAPlateAndADriver()
        Dim driver = NewUser(16)
        Dim plate = Code("PL")
        Dim b = Manager()
        b.Get("Service/PlateNoListForm.aspx")
        b.Click("btnNewBranch")
        ' A vehicle without a plate number is refused.
        b.Click("btnSave", Fields("cboDriver", driver))
        Assert.Contains("Please enter a Plate No.", Alert(b))
        b.Click("btnSave", Fields("txtPlateNo", plate, "cboDriver", driver, "cboPlateType", "Public"))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Dim row = Db.Table("select * from servicevehicle where plateNo=@p0", plate).Rows(0)
        ' The driver's user code is stored as driverID, and the chosen plate type as text.
        Assert.Equal(driver, row("driverID"))
        Assert.Equal("Public", row("plateType"))
        b.Get("Service/PlateNoListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", plate))
        SelectRow(b, "gvList", plate)
        Assert.Equal(plate, b.Text("txtPlateNo"))
    End Sub

    <Fact>
    Public Sub PMSetSchedulesItsEquipmentCards()
        Dim c = NewCustomer()
        Dim s1 = Code("SN")
        Dim s2 = Code("SN")
        NewCard(c, s1, "IT" & s1)
        NewCard(c, s2, "IT" & s2)
        Dim name = Code("SET")
        Dim b = Manager()
        b.Get("Service/PMSetListForm.aspx")
        b.Click("btnNewBranch")
        Dim setID = b.Text("txtCode")
        ' In the PM set form the search behind btnSearchTech finds equipment cards, here by
        ' customer code.
        b.Click("btnSearchTech", Fields("txtSearchTech", c))
        ' Every found card is ticked and added to the set.
        b.Click("btnSelect", TickAll(b, "gvTechList"))
        Assert.Contains(s2, b.Html)
        b.Click("btnSave", Fields("txtName", name, "txtFirstPM", "01/15/2027"))
        ' The second PM date is required when the first is given.
        Assert.Contains("Please enter a Second PM Schedule.", Alert(b))
        b.Click("btnSave", Fields("txtName", name, "txtFirstPM", "01/15/2027", "txtSecondPM", "04/15/2027", "txtThirdPM", "07/15/2027", "txtFourthPM", "10/15/2027"))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' The set's second PM date reads back as text "2027-04-15".
        Assert.Equal("2027-04-15", Db.Scalar("select secondPM from pmseth where id=@p0", setID))
        ' the set's dates go to its cards
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from equipmentcard where customerCode=@p0 and dtFirstPM='2027-01-15' and dtFourthPM='2027-10-15'", c)))
        b.Get("Service/PMSetListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", name))
        SelectRow(b, "gvList", name)
        ' The reopened set lists its cards.
        Assert.Contains(s1, b.Html)
    End Sub

    <Fact>
    Public Sub PMSetCustomFieldIsSavedAndShown()
        Dim c = NewCustomer()
        Dim s1 = Code("SN")
        NewCard(c, s1, "IT" & s1)
        Dim site = Code("P"), checkedOn = Code("D")
        ' The two fields get consecutive ids starting from a random number.
        Dim field = New Random().Next(1000, 99999)
        ' A text column and a date column are added to pmseth; only the text field is filled on
        ' the form.
        Db.Execute("alter table pmseth add column U_" & site & " varchar(50) null, add column U_" & checkedOn & " date null")
        ' a date field beside the text field: its column takes no value on insert
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values " &
                   "('pmseth', @p2, @p0, 'Site', 'A', 'R', '50', 'N', 1), ('pmseth', @p2 + 1, @p1, 'Checked', 'D', 'D', '10', 'N', 1)", site, checkedOn, field)
        ' The Finally block removes the oudf rows and drops the columns whatever the outcome.
        Try
            Dim b = Manager()
            b.Get("Service/PMSetListForm.aspx")
            b.Click("btnNewBranch")
            Dim setID = b.Text("txtCode")
            b.Click("btnSearchTech", Fields("txtSearchTech", c))
            b.Click("btnSelect", TickAll(b, "gvTechList"))
            ' The set's custom text box is named txtU_ plus the alias and is posted with the four
            ' PM dates.
            b.Click("btnSave", Fields("txtName", Code("SET"), "txtFirstPM", "01/15/2027", "txtSecondPM", "04/15/2027", "txtThirdPM", "07/15/2027",
                                      "txtFourthPM", "10/15/2027", "txtU_" & site, "Plant 2"))
            Assert.Contains("Record Successfully Saved!", Alert(b))
            Assert.Equal("Plant 2", Db.Scalar("select U_" & site & " from pmseth where id=@p0", setID))
            ' After the save the page shows the custom value again.
            Assert.Equal("Plant 2", b.Text("txtU_" & site))
        Finally
            Db.Execute("delete from oudf where aliasID in (@p0, @p1)", site, checkedOn)
            Db.Execute("alter table pmseth drop column U_" & site & ", drop column U_" & checkedOn)
        End Try
    End Sub

    <Fact>
    Public Sub ServiceVehicleCustomFieldsAreSavedAndANumberIsRequired()
        Dim driver = NewUser(16)
        Dim plate = Code("PL")
        Dim color = Code("V"), seats = Code("N"), bought = Code("D")
        Dim field = New Random().Next(1000, 99999)
        ' Three custom columns, text, decimal and date, are added to servicevehicle.
        Db.Execute("alter table servicevehicle add column U_" & color & " varchar(50) null, add column U_" & seats & " decimal(19,6) null, add column U_" & bought & " date null")
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values " &
                   "('servicevehicle', @p2, @p0, 'Color', 'A', 'R', '50', 'N', 1), ('servicevehicle', @p2 + 1, @p1, 'Seats', 'N', 'R', '10', 'N', 1), " &
                   "('servicevehicle', @p2 + 2, @p3, 'Bought', 'D', 'D', '10', 'N', 1)", color, seats, field, bought)
        Try
            Dim b = Manager()
            b.Get("Service/PlateNoListForm.aspx")
            b.Click("btnNewBranch")
            ' The seat count "x" is not numeric; the same field set is posted again after
            ' correcting it.
            Dim f = Fields("txtPlateNo", plate, "cboDriver", driver, "cboPlateType", "Public", "txtU_" & color, "Red", "txtU_" & seats, "x")
            b.Click("btnSave", f)
            Assert.Contains("Please enter a valid numeric value for Seats", Alert(b))
            ' The refused post stores no vehicle at all.
            Assert.Equal(0L, CLng(Db.Scalar("select count(*) from servicevehicle where plateNo=@p0", plate)))
            ' Only the seats value is changed before the second save.
            f("txtU_" & seats) = "4"
            b.Click("btnSave", f)
            Dim row = Db.Table("select * from servicevehicle where plateNo=@p0", plate).Rows(0)
            Assert.Equal("Red", row("U_" & color))
            ' The numeric field is stored as a decimal, 4.
            Assert.Equal(4D, CDec(row("U_" & seats)))
            Assert.Equal("Red", b.Text("txtU_" & color))
        Finally
            Db.Execute("delete from oudf where aliasID in (@p0, @p1, @p2)", color, seats, bought)
            Db.Execute("alter table servicevehicle drop column U_" & color & ", drop column U_" & seats & ", drop column U_" & bought)
        End Try
    End Sub
#End Region

#Region "Repair services"
    <Fact>
    Public Sub RepairServiceReceivesASoldUnitAndLogsItsTasksToRelease()
        Dim pay = NewPayType()
        Dim piece = NewPiece()
        ' The piece is sold through its own sale row, which the repair page finds by serial.
        Dim sale = Sold(piece, pay)
        Dim lab = Code("LB")
        ' A branch of type Service is offered by its name as the place a unit can be transferred
        ' to.
        Db.Execute("insert into branch (brCode, brnme, type) values (@p0, @p1, 'Service')", lab, "Lab " & lab)
        Dim b = Manager()
        b.Get("Transactions/ServicesListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnPost")
        ' Posting before any serial is entered is refused with a message in the popup.
        Assert.Equal("Please enter a valid serial number to be change.", b.Text("lblMessagePopupText"))
        ' Typing the serial posts back and fills the item code with the same value, as NewPiece
        ' made it.
        b.Click("txtSerialNo", Fields("txtSerialNo", piece))
        Assert.Equal(piece, b.Text("txtCode"))
        ' the unit's sale is found by its serial
        b.Click("btnAddItem")
        ' Adding the item finds the sale by serial and shows its transaction number and buyer.
        Assert.Equal(sale, b.Text("lblTransNo"))
        Assert.Equal("Buyer " & sale, b.Text("lblCustName"))
        b.Click("btnPost", Fields("txtRemarks", "Cracked stone", "txtContactName", "Buyer"))
        ' The first post saves the repair with status Saved.
        Assert.Equal("Saved", b.Text("lblStatus"))
        Dim transNo = b.Text("txtTransNo")
        ' Assess, transfer, receive and release follow in this order; each logs one task.
        b.Click("btnAssessOk", Fields("txtAssessInspectedBy", "Jeweler", "txtAssessNotes", "Reset stone"))
        b.Click("btnTransferOk", Fields("cboTransferToBranch", "Lab " & lab, "txtTransferDeliveryPerson", "Rider"))
        ' The transfer records the destination by its branch name, "Lab" plus the code.
        Assert.Equal("Lab " & lab, Db.Scalar("select lastBranch from service where transno=@p0", transNo))
        b.Click("btnReceivedOK", Fields("cboReceivedFromBranch", "Lab " & lab, "txtReceivedReceivedBy", "Clerk"))
        b.Click("btnReleaseOK", Fields("txtReleaseReleaseBy", "Clerk", "txtReleaseReceivedBy", "Buyer"))
        Dim head = Db.Table("select * from service where transno=@p0", transNo).Rows(0)
        ' After release the repair is Posted, with Released as its last step.
        Assert.Equal("Posted", head("status"))
        Assert.Equal("Released", head("lastStatus"))
        Assert.Equal(piece, head("hserno"))
        Dim tasks = Db.Table("select stat from servicetask where transno=@p0 order by taskNo", transNo)
        ' Four tasks in task-number order, one for each step.
        Assert.Equal({"Assessed", "Transferred", "Received", "Released"}, tasks.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("stat"))).ToArray())
        ' Task numbers are the transaction number with a three-digit suffix; the fourth is -004.
        Assert.Contains(transNo & "-004", b.Html)

        b.Get("Transactions/ServicesListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", piece))
        SelectRow(b, "gvList", transNo)
        ' The reopened repair shows the serial in txtRtnSerialNo.
        Assert.Equal(piece, b.Text("txtRtnSerialNo"))

        ' a unit with no sale behind it has no invoice date, so its record cannot be stored
        Dim unsold = NewPiece()
        b.Get("Transactions/ServicesListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("txtSerialNo", Fields("txtSerialNo", unsold))
        b.Click("btnAddItem")
        b.Click("btnPost")
        ' A piece with no sale has no invoice date, so the save fails with the Not Saved! heading
        ' and no repair row.
        Assert.Equal("Not Saved!", b.Text("lblMessagePopupHeading"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from service where hserno=@p0", unsold)))
    End Sub

    <Fact>
    Public Sub RepairServiceMayCallItsSessionPageMethod()
        Dim b = Manager()
        ' The page method is called directly with JSON naming each field; all values are plain
        ' strings.
        Dim answer = b.Json("Transactions/ServicesForm.aspx/SaveSessionWeb",
            "{""txtRtnCode"":""A"",""txtRtnDescription"":""B"",""txtRtnPrice"":""1"",""txtRtnDiscount"":""0"",""txtRtnTotal"":""1"",""lblTransDate"":""12/01/2026""," &
            """lblTransNo"":""T"",""lblInvNo"":""I"",""lblOrNo"":""O"",""lblPaymentType"":""P"",""lblCustCode"":""C"",""lblCustName"":""N"",""lblPlan"":""L""," &
            """lblSimCard"":""S"",""lblTotalQty"":""1"",""lblTotalAmount"":""1""}")
        ' The answer text contains "Saved".
        Assert.Contains("Saved", answer)
    End Sub
#End Region

#Region "Cash sales, exchanges and returns"
    <Fact>
    Public Sub CashSaleOfTwoPiecesPaidTwoWaysIsPostedAndStockFalls()
        Dim cash = NewPayType()
        Dim card = NewPayType()
        Dim p1 = NewPiece()
        Dim p2 = NewPiece()
        Dim seller = Code("SP")
        ' The salesperson is active in branch '000', so the sale form can offer it.
        Db.Execute("insert into salesemp (sempcd, sempnm, brcode, inactive) values (@p0, @p1, '000', 0)", seller, "Seller " & seller)
        Dim b = Manager()
        b.Get("Transactions/InvoicePaymentListForm.aspx")
        b.Click("btnNewBranch")
        ' The header fields are sent with the first Add Item so the invoice number and pay type
        ' stay on the form.
        Dim header = Fields("txtInvoiceNo", "INV" & p1, "cboPaymentType", cash, "cboSalesPerson", seller, "txtCustomerName", "Walk-in " & p1)
        ' the discount gives the line's total
        b.Click("txtDiscount", Fields("txtSerialNo", p1, "txtCode", p1, "txtDescription", "Ring " & p1, "txtPrice", "1000", "txtDiscount", "100"))
        Assert.Equal("900.00", b.Text("txtTotal"))
        b.Click("btnAddItem", header)
        ' The second line, 500 with no discount, brings the total due to 900 + 500 = "1,400.00".
        b.Click("btnAddItem", Fields("txtSerialNo", p2, "txtCode", p2, "txtDescription", "Ring " & p2, "txtPrice", "500", "txtDiscount", "0", "txtTotal", "500"))
        Assert.Equal("1,400.00", b.Text("lblTotalDue"))
        Assert.Equal("INV" & p1, b.Text("txtInvoiceNo"))
        b.Click("btnPost")
        ' Posting with items but no payment is refused.
        Assert.Equal("Please add payment first before posting.", b.Text("lblMessagePopupText"))
        b.Click("btnAddPayment", Fields("cboDivPaymentType", cash, "txtPayAmount", "1000"))
        ' The card payment carries an approval code and issuing bank beside the amount.
        b.Click("btnAddPayment", Fields("cboDivPaymentType", card, "txtPayAmount", "500", "txtApprovalCode", "AP1", "txtIssuingBank", "FB"))
        ' Paid 1000 + 500 = 1500 against 1400 due leaves "100.00" change.
        Assert.Equal("100.00", b.Text("txtChange"))
        b.Click("btnPost")
        Assert.Equal("Record Successfully Saved!", b.Text("lblMessagePopupText"))
        Assert.Equal("Posted", b.Text("lblStatus"))
        Dim transNo = b.Text("txtTransNo")
        Dim head = Db.Table("select * from invh where transNo=@p0", transNo).Rows(0)
        Assert.Equal(1400D, CDec(head("docttl")))
        Assert.Equal(seller, head("saleper"))
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from invl where transNo=@p0", transNo)))
        ' Payment lines sum to 1500, and the change, 100, is stored apart in inpay2.
        Assert.Equal(1500D, CDec(Db.Scalar("select sum(payamnt) from inpay1 where transno=@p0", transNo)))
        Assert.Equal(100D, CDec(Db.Scalar("select amntchange from inpay2 where transNo=@p0", transNo)))
        ' both pieces leave stock
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from osri where itemcode in (@p0, @p1) and status = 1", p1, p2)))
        ' The stock card logs the sale under stat IP.
        Assert.Equal("IP", Db.Scalar("select stat from stockcard where transno=@p0 and serialNo=@p1", transNo, p2))

        b.Get("Transactions/InvoicePaymentListForm.aspx")
        SelectRow(b, "gvList", transNo)
        Assert.Equal("INV" & p1, b.Text("txtInvoiceNo"))
        ' The opened sale offers its print slip link with m=ip.
        Assert.Contains("Printpage.aspx?m=ip", b.Html)
    End Sub

    <Fact>
    Public Sub CashSaleOfAnItemWithNoSerialRowIsPosted()
        Dim cash = NewPayType()
        Dim item = Code("NS")
        Dim b = Manager()
        b.Get("Transactions/InvoicePaymentListForm.aspx")
        b.Click("btnNewBranch")
        ' The item has no osri row; header and line go in one Add Item.
        b.Click("btnAddItem", Fields("txtInvoiceNo", "INV" & item, "cboPaymentType", cash, "txtSerialNo", item, "txtCode", item, "txtDescription", "Strap " & item, "txtPrice", "300", "txtDiscount", "0", "txtTotal", "300"))
        b.Click("btnAddPayment", Fields("cboDivPaymentType", cash, "txtPayAmount", "300"))
        b.Click("btnPost")
        Assert.Equal("Record Successfully Saved!", b.Text("lblMessagePopupText"))
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(1L, CLng(Db.Scalar("select count(*) from invh where transNo=@p0", transNo)))
        ' The stock card row is keyed by item code, as there is no serial row.
        Assert.Equal("IP", Db.Scalar("select stat from stockcard where transno=@p0 and itemCode=@p1", transNo, item))
    End Sub

    <Fact>
    Public Sub CashSaleNeedsAnInvoiceNumberAndAnItem()
        Dim b = Manager()
        b.Get("Transactions/InvoicePaymentListForm.aspx")
        b.Click("btnNewBranch")
        Dim transNo = b.Text("txtTransNo")
        ' An empty sale is refused first for the invoice number.
        b.Click("btnPost")
        Assert.Equal("Please enter a invoice no.", b.Text("lblMessagePopupText"))
        b.Click("btnPost", Fields("txtInvoiceNo", "INV" & transNo))
        ' With an invoice number the next refusal is for items.
        Assert.Equal("Please add an item first before posting.", b.Text("lblMessagePopupText"))
        b.Click("btnAddPayment", Fields("txtPayAmount", "a lot"))
        ' A payment amount that is not a number is refused, and nothing reaches invh.
        Assert.Equal("Please enter a valid amount.", b.Text("lblMessagePopupText"))
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from invh where transNo=@p0", transNo)))
    End Sub

    <Fact>
    Public Sub ExchangeReturnsASoldPieceForAnotherAndSettlesTheDifference()
        Dim cash = NewPayType()
        ' The returned piece has price 900 and is sold; the replacement costs 1500 and is in
        ' stock.
        Dim old = NewPiece(900, True)
        Dim sale = Sold(old, cash)
        Dim replacement = NewPiece(1500)
        Dim b = Manager()
        b.Get("Transactions/ExchangeListForm.aspx")
        b.Click("btnNewBranch")
        ' the returned piece's sale is found by its serial
        b.Click("txtRtnSerialNo", Fields("txtRtnSerialNo", old))
        ' The returned piece's total comes from its sale line, 900.
        Assert.Equal("900.00", b.Text("txtRtnTotal"))
        Assert.Equal(sale, b.Text("lblTransNo"))
        b.Click("txtSerialNo", Fields("txtSerialNo", replacement))
        Assert.Equal("1,500.00", b.Text("txtPrice"))
        b.Click("btnAddItem")
        ' The difference due is 1500 - 900 = "600.00".
        Assert.Equal("600.00", b.Text("lblTotalDue"))
        b.Click("btnPost")
        Assert.Equal("Please add payment first before posting.", b.Text("lblMessagePopupText"))
        b.Click("btnAddPayment", Fields("cboDivPaymentType", cash, "txtPayAmount", "600"))
        ' A reason is posted with the exchange.
        b.Click("btnPost", Fields("txtReason", "Too small"))
        Assert.Equal("Record Successfully Saved!", b.Text("lblMessagePopupText"))
        Dim transNo = b.Text("txtTransNo")
        Dim head = Db.Table("select * from exch where transno=@p0", transNo).Rows(0)
        Assert.Equal(old, head("hserno"))
        Assert.Equal(sale, head("rtransno"))
        ' The exchange's document total is the difference, 600, which is also the amount paid.
        Assert.Equal(600D, CDec(head("docttl")))
        Assert.Equal(600D, CDec(Db.Scalar("select amntpaid from einpay2 where transNo=@p0", transNo)))
        ' the returned piece is back in stock, the replacement is out
        Assert.Equal(0, CInt(Db.Scalar("select status from osri where itemcode=@p0", old)))
        Assert.Equal(1, CInt(Db.Scalar("select status from osri where itemcode=@p0", replacement)))
        ' The stock card logs the exchange under stat EC.
        Assert.Equal("EC", Db.Scalar("select stat from stockcard where transno=@p0", transNo))

        b.Get("Transactions/ExchangeListForm.aspx")
        SelectRow(b, "gvList", transNo)
        Assert.Equal(old, b.Text("txtRtnSerialNo"))
    End Sub

    <Fact>
    Public Sub ExchangeOfAnUnknownPieceIsRefused()
        Dim b = Manager()
        b.Get("Transactions/ExchangeListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("txtRtnSerialNo", Fields("txtRtnSerialNo", Code("NONE")))
        ' An unknown serial gets "This item has no record".
        Assert.Equal("This item has no record", b.Text("lblMessagePopupText"))
        b.Click("btnPost")
        ' Posting without a replacement item is then refused.
        Assert.Equal("Please add an item to replace first before posting.", b.Text("lblMessagePopupText"))
    End Sub

    <Fact>
    Public Sub RefundTakesASoldPieceBackIntoStockAndIsListedAndReported()
        Dim cash = NewPayType()
        Dim piece = NewPiece(900, True)
        Dim sale = Sold(piece, cash)
        Dim b = Manager()
        b.Get("Transactions/ReturnListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnPost")
        ' Posting an empty refund is refused.
        Assert.Equal("Please add an item first before posting.", b.Text("lblMessagePopupText"))
        b.Click("btnAddItem", Fields("txtSerialNo", Code("NONE")))
        ' An unknown serial has no sale record and is not added.
        Assert.Equal("This item has no sale record.", b.Text("lblMessagePopupText"))
        ' the piece's sale is found by its serial
        b.Click("btnAddItem", Fields("txtSerialNo", piece))
        ' The grid row shows the sale's transaction number; the refund total is its line total,
        ' 900.
        Assert.Contains(sale, b.Text("gvList"))
        Assert.Equal("900.00", b.Text("txtTotalRefund"))
        ' Credit memo number, pay type and reason are posted together.
        b.Click("btnPost", Fields("txtCMNo", "CM" & piece, "cboPayType", cash, "txtReason", "Changed mind"))
        Assert.Equal("Record Successfully Saved!", b.Text("lblMessagePopupText"))
        Dim transNo = b.Text("txtTransNo")
        Dim head = Db.Table("select * from refndh where transno=@p0", transNo).Rows(0)
        Assert.Equal("CM" & piece, head("CMNo"))
        Assert.Equal(900D, CDec(head("totalAmountRefund")))
        ' The refund line stores the piece's serial.
        Assert.Equal(piece, Db.Scalar("select serNo from refndl where transNo=@p0", transNo))
        ' the piece is back in stock
        Assert.Equal(0, CInt(Db.Scalar("select status from osri where itemcode=@p0", piece)))

        b.Get("Transactions/ReturnListForm.aspx")
        SelectRow(b, "gvList", transNo)
        Assert.Equal("CM" & piece, b.Text("txtCMNo"))
        Assert.Contains(piece, b.Text("gvList"))
        ' Today's date, formatted month first with the invariant culture, is used as both start
        ' and end of the report.
        Dim day = Date.Today.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
        b.Get("Operation/Reports/DailyReturnReportForm.aspx?b=999&bn=All&s=" & day & "&e=" & day)
        ' The report shows each returned piece as its serial, a hyphen and the item name.
        Assert.Contains(piece & "-Ring " & piece, b.Text("gvList"))
    End Sub

    <Fact>
    Public Sub ReturnsListShowsPostedRefundsOfTheBranch()
        Dim posted = Code("RF")
        Dim draft = Code("RF")
        ' Two refunds of branch '000': a posted one of 750 and a draft of 10.
        Db.Execute("insert into refndh (transno, brcode, transDate, CMNo, totalAmountRefund, status) values (@p0, '000', now(), @p1, 750, 'Posted'), (@p2, '000', now(), @p3, 10, 'Draft')",
                   posted, "CM" & posted, draft, "CM" & draft)
        Dim b = Manager()
        b.Get("Transactions/ReturnListForm.aspx")
        Assert.Contains("CM" & posted, b.Html)
        ' Only the posted refund is listed, its amount shown as "750.00".
        Assert.Contains(">750.00<", b.Html)
        Assert.DoesNotContain("CM" & draft, b.Html)
    End Sub
#End Region

#Region "Print slip"
    <Fact>
    Public Sub PrintSlipShowsAnInvoiceWithItsPaymentAndATransferOut()
        Dim pay = NewPayType()
        Dim piece = NewPiece()
        Dim sale = Sold(piece, pay)
        Dim b = Manager()
        ' Mode ip prints a sale by its transaction number.
        b.Get("Transactions/Printpage.aspx?m=ip&id=" & sale)
        ' The slip shows the invoice number, item name and serial in this order.
        Assert.Contains("INV" & sale & " Ring " & piece & " " & piece, b.Text("lblInvoicePayment"))

        Dim transfer = Code("TO")
        ' Mode to prints a transfer out; the header gives the destination branch and the date.
        Db.Execute("insert into trout (transno, brcode, transDate, tobrnnm, remarks, nobox, ttlqty, status) values (@p0, '000', '2026-12-05', 'North Branch', 'Fragile', 2, 3, 'Posted')", transfer)
        ' Three lines: item W1 twice with serials S1 and S2, and item B1 once with S3.
        Db.Execute("insert into troutln (transno, brcode, itemcd, itemnm, qty, serNo) values (@p0, '000', 'W1', 'Watch', 1, 'S1'), (@p0, '000', 'W1', 'Watch', 1, 'S2'), (@p0, '000', 'B1', 'Band', 1, 'S3')", transfer)
        b.Get("Transactions/Printpage.aspx?m=to&id=" & transfer)
        Assert.Equal("North Branch", b.Text("lblTransOutTo"))
        ' The date is shown month first, 12/05/2026.
        Assert.Equal("12/05/2026", b.Text("lblTransOutDate"))
        ' items are grouped with their serials under them
        Dim details = Regex.Replace(b.Text("tblDetails"), "\s", "")
        ' The two W1 lines are grouped into one with quantity 2, and their serials are listed
        ' under it.
        Assert.Contains("W1Watch2", details)
        Assert.Contains("S1", details)
        Assert.Contains("S3", details)
    End Sub
#End Region
End Class
