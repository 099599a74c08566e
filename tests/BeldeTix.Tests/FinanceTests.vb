Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Finance set-up, banking and payments, driven over HTTP as the manager does them from the menu:
''' journal entries, dimensions, cost centers, tax groups, withholding tax, currencies, payment
''' terms, other tenders, expense types, incoming and outgoing payments, deposits, cheque
''' cancellation, reconciliation and collection assignment.
''' </summary>
Public Class FinanceTests

    ''' <summary>
    ''' One Random is shared by every test in the class, so the suffixes of successive tests come
    ''' from one sequence instead of from instances seeded at nearly the same moment.
    ''' </summary>
    Private Shared ReadOnly Rng As New Random()

    ''' <summary>
    ''' Returns five digits from 10000 to 99998, because the upper bound of Random.Next is
    ''' exclusive. Tests build every code, name and remark from this value, and the database checks
    ''' select rows by those values.
    ''' </summary>
    Private Shared Function Suffix() As String
        ' Random is not safe for concurrent use, so each draw holds a lock on the shared instance.
        SyncLock Rng
            Return Rng.Next(10000, 99999).ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Gives a fresh Browser with its own cookie container, logged in as manager. Each test
    ''' therefore starts on its own session and never shares page state with another test.
    ''' </summary>
    Private Shared Function LoggedIn() As Browser
        ' The Browser must exist before Login, since Login first GETs LoginForm.aspx to read the
        ' form it posts back.
        Dim b As New Browser
        b.Login("manager", "manager")
        Return b
    End Function

    ''' <summary>
    ''' Builds the fields to post from alternating control IDs and values. For example, F("txtCode",
    ''' "A", "txtName", "B") gives {txtCode=A, txtName=B}.
    ''' </summary>
    Private Shared Function F(ParamArray kv As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' The loop stops at Length - 2, so an odd count drops its last key. A key given twice
        ' keeps its later value.
        For i = 0 To kv.Length - 2 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    ''' <summary>The texts of the AlertMessage calls the page registered (the master's own script aside).</summary>
    Private Shared Function Alerts(b As Browser) As String
        ' Collects every two-argument AlertMessage call on the current page into one string. Tests
        ' then use Assert.Contains on it instead of matching the script text exactly.
        Dim sb As New Text.StringBuilder
        ' Each argument must be a single-quoted literal. A backslash escapes the next character,
        ' so \' does not end the argument. Calls with variable arguments do not match. Escapes are
        ' not undone, so a message containing \' is returned with the backslash.
        For Each m As Match In Regex.Matches(b.Html, "AlertMessage\('((?:[^'\\]|\\.)*)',\s*'((?:[^'\\]|\\.)*)'\)")
            ' Each alert becomes "first | second ; ". For example, AlertMessage('Error', 'Please
            ' enter ref 1.') gives "Error | Please enter ref 1. ; ".
            sb.Append(m.Groups(1).Value).Append(" | ").Append(m.Groups(2).Value).Append(" ; ")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The form field name of a control in a grid row (row 0 is the first data row).</summary>
    Private Shared Function RowField(grid As String, row As Integer, control As String) As String
        ' Grid rows take the control IDs ctl02, ctl03 and so on, because data rows start two
        ' numbers above zero. Row 0 gives ctl00$MainContent$gvList$ctl02$txtDebit. The "00" format
        ' only pads, so row 98 gives ctl100.
        Return "ctl00$MainContent$" & grid & "$ctl" & (row + 2).ToString("00") & "$" & control
    End Function

    ''' <summary>The row (0 = first data row) of the grid that shows the text: the last row control named before it.</summary>
    Private Shared Function RowOf(b As Browser, grid As String, text As String) As Integer
        ' Only the first occurrence of the text counts. The text should therefore appear in just
        ' one row, or its first appearance must be in the wanted row.
        Dim at = b.Html.IndexOf(text)
        Assert.True(at >= 0, "the grid shows " & text)
        ' Searching right to left from the text finds the nearest grid control name before it,
        ' which belongs to the row that contains the text. If no control name precedes the text,
        ' the group is empty and CInt throws.
        Dim m = Regex.Match(b.Html.Substring(0, at), "\$" & grid & "\$ctl(\d+)\$", RegexOptions.RightToLeft)
        ' Turns the control number back into a row index. For example, a match of ctl04 gives row
        ' 2, which is the reverse of RowField.
        Return CInt(m.Groups(1).Value) - 2
    End Function

    ''' <summary>
    ''' The forms are posted dates as MM/dd/yyyy with the invariant culture, so the format does not
    ''' depend on the test machine's locale. For example, 15 January 2024 gives "01/15/2024".
    ''' </summary>
    Private Shared Function Today() As String
        Return DateTime.Now.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Database decimals, integers and numeric strings all compare as Decimal against literals such
    ''' as 1500D. A NULL column (DBNull) makes Convert.ToDecimal throw.
    ''' </summary>
    Private Shared Function Num(value As Object) As Decimal
        Return Convert.ToDecimal(value)
    End Function

    ''' <summary>Fixture document numbers end in letters, so that the forms' next numbers (the highest six
    ''' trailing digits plus one) are left alone.</summary>
    Private Shared Function ArNo(s As String, i As Integer) As String
        ' For example, s = "12345" and i = 1 give "ARI-12345-1X00000". Only five digits follow the
        ' letter X, so the number never ends in a run of six digits.
        Return "ARI-" & s & "-" & i & "X00000"
    End Function

    ''' <summary>
    ''' This is the A/P counterpart of ArNo. For example, "API-12345-2X00000".
    ''' </summary>
    Private Shared Function ApNo(s As String, i As Integer) As String
        Return "API-" & s & "-" & i & "X00000"
    End Function

    ''' <summary>A customer with two open A/R invoices (one installment each), as the A/R invoice form leaves them.</summary>
    Private Shared Function ArFixture(s As String, amount1 As Decimal, amount2 As Decimal) As String
        ' The customer code is "FC" plus the suffix. The invoices are later found by ArNo(s, 1)
        ' and ArNo(s, 2).
        Dim code = "FC" & s
        ' Inserts an active customer in PHP, whose name "Customer " & s is what the customer
        ' searches look for.
        Db.Execute("INSERT INTO customer (code, customerName, isActive, currencyCode) VALUES (@p0, @p1, 1, 'PHP')", code, "Customer " & s)
        Dim i = 1
        ' The first amount goes to invoice 1 and the second to invoice 2. Tests rely on this order
        ' when they check balances by ArNo index.
        For Each amount In {amount1, amount2}
            Dim transNo = ArNo(s, i)
            ' The header opens with the whole amount as balance and nothing paid. @p2 fills both
            ' totalPaymentDue and amountBalance.
            Db.Execute("INSERT INTO invoiceh (transNo, brcode, customercode, transDate, documentDate, totalPaymentDue, amountBalance, amountPaid, status, invType, currencyCode) " &
                       "VALUES (@p0, '000', @p1, curdate(), curdate(), @p2, @p2, 0, 'Open', 'A/R Invoice', 'PHP')", transNo, code, amount)
            ' A single schedule (sched 1) carries the same amount, so header and schedule balances
            ' agree before any payment.
            Db.Execute("INSERT INTO invoiceschedule (transNo, sched, invType, customercode, brcode, transDate, duedate, amountDue, amountBalance, amountPaid, dtAdded) " &
                       "VALUES (@p0, 1, 'A/R Invoice', @p1, '000', curdate(), curdate(), @p2, @p2, 0, now())", transNo, code, amount)
            i += 1
        Next
        Return code
    End Function

    ''' <summary>A vendor with two open A/P invoices, as the A/P invoice form leaves them.</summary>
    Private Shared Function ApFixture(s As String, amount1 As Decimal, amount2 As Decimal) As String
        ' The vendor code is "FV" plus the suffix. The vendor searches use the name "Vendor " & s
        ' instead.
        Dim code = "FV" & s
        Db.Execute("INSERT INTO vendor (code, vendorname, isActive, currencyCode) VALUES (@p0, @p1, 1, 'PHP')", code, "Vendor " & s)
        Dim i = 1
        ' As in ArFixture, the first amount goes to bill 1 and the second to bill 2. Headers go to
        ' apinvoiceh and schedules to apinvoiceschedule.
        For Each amount In {amount1, amount2}
            Dim transNo = ApNo(s, i)
            Db.Execute("INSERT INTO apinvoiceh (transNo, brcode, vendorcode, transDate, documentDate, totalPaymentDue, amountBalance, amountpaid, status, invType, currencyCode) " &
                       "VALUES (@p0, '000', @p1, curdate(), curdate(), @p2, @p2, 0, 'Open', 'A/P Invoice', 'PHP')", transNo, code, amount)
            ' Each bill gets one schedule, sched 1, for its whole amount. The outgoing-payment
            ' cancellation test later reshapes this into two schedules.
            Db.Execute("INSERT INTO apinvoiceschedule (transNo, sched, invType, vendorcode, brcode, transDate, duedate, amountDue, amountBalance, amountpaid, dtAdded) " &
                       "VALUES (@p0, 1, 'A/P Invoice', @p1, '000', curdate(), curdate(), @p2, @p2, 0, now())", transNo, code, amount)
            i += 1
        Next
        Return code
    End Function

    ''' <summary>A posted incoming payment of an A/R invoice by one cheque, as IncomingPaymentForm posts it.</summary>
    Private Shared Sub ChequePaymentFixture(s As String, customer As String, invoice As String, amount As Decimal)
        ' The payment number is fixed per suffix. CancellingADepositedChequeReopensTheInvoice
        ' writes this same number to add a second invoice to the payment, so this fixture must run
        ' first.
        Dim payment = "FIP-" & s & "X00000"
        ' The header is stored already posted and Closed, with amount due and paid both equal to
        ' the cheque amount.
        Db.Execute("INSERT INTO incomingpaymenth (transNo, status, brcode, docType, customercode, documentDate, transdate, incomingStat, invoiceTransNo, amntdue, amntpaid, remarks) " &
                   "VALUES (@p0, 'Closed', '000', 'Customer', @p1, curdate(), curdate(), 'Posted', '', @p2, @p2, '')", payment, customer, amount)
        ' Stores one cheque line with bank FB, account "AC"&s and cheque "CH"&s. The deposit and
        ' cheque-cancellation tests find the cheque by that number. isDeposit is not given here.
        ' The deposit test expects it to read 1 only after a deposit.
        Db.Execute("INSERT INTO incomingpaymentl (transno, brcode, addedbyuser, paytype, payamnt, dtCheck, bankCode, bankname, bankBranch, accountNo, chequeNo, glAccount) " &
                   "VALUES (@p0, '000', 'manager', 'Cheque', @p1, curdate(), 'FB', 'First Bank', 'Main', @p2, @p3, '10300')", payment, amount, "AC" & s, "CH" & s)
        ' Links the payment to schedule 1 of the invoice, paying it in full, so a cancellation has
        ' something to reverse.
        Db.Execute("INSERT INTO incomingpaymentschedule (transno, invTransNo, invSched, invDate, dueDate, invType, InvAmount, amountBalance, totalPayment) " &
                   "VALUES (@p0, @p1, '1', curdate(), curdate(), 'A/R Invoice', @p2, @p2, @p2)", payment, invoice, amount)
        ' Moves the amount from balance to paid on the header. The status is left as it was
        ' ('Open').
        Db.Execute("UPDATE invoiceh SET amountPaid = amountPaid + @p1, amountBalance = amountBalance - @p1 WHERE transNo = @p0", invoice, amount)
        ' The schedule is reduced by the same amount, so header and schedule stay equal.
        Db.Execute("UPDATE invoiceschedule SET amountPaid = amountPaid + @p1, amountBalance = amountBalance - @p1 WHERE transNo = @p0", invoice, amount)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' Journal entry
    ' ---------------------------------------------------------------------------------------------

    ''' <summary>Opens a new journal entry and adds the accounts found by the G/L search (two lines).</summary>
    Private Shared Function NewJournalEntryWithTwoAccounts() As Browser
        ' All journal-entry tests that need lines start here, on a new entry whose grid rows 0 and
        ' 1 hold two G/L accounts.
        Dim b = LoggedIn()
        b.Get("Financials/JournalEntryListForm.aspx")
        b.Click("btnNewJE")
        ' The G/L search for "Cash" must list at least two accounts in the shared database.
        b.Click("btnSearchItem", F("txtSearchItem", "Cash"))
        ' Collects the full names of the row check boxes in the search grid, in page order.
        Dim boxes = Regex.Matches(b.Html, "name=""(ctl00\$MainContent\$gvItemList\$ctl\d+\$chkRow)""")
        Assert.True(boxes.Count >= 2, "the G/L search lists the cash accounts")
        ' Posts the two check boxes as ticked together with the Select click, just as a browser
        ' sends ticked boxes. FormFields leaves out any unticked box.
        b.Click("btnSelect", F(boxes(0).Groups(1).Value, "on", boxes(1).Groups(1).Value, "on"))
        Return b
    End Function

    <Fact>
    Public Sub JournalEntryPostsBalancedLines()
        Dim s = Suffix()
        Dim b = NewJournalEntryWithTwoAccounts()
        ' Row 0 debits 1500 and row 1 credits 1500. The SC columns carry 30 on each side. Only row
        ' 0 gets a line remark.
        b.Click("btnPost", F("txtRemarks", "JE " & s, "txtRef1", "R" & s,
                             RowField("gvList", 0, "txtDebit"), "1500", RowField("gvList", 1, "txtCredit"), "1500",
                             RowField("gvList", 0, "txtDebitSC"), "30", RowField("gvList", 1, "txtCreditSC"), "30",
                             RowField("gvList", 0, "txtRemarks"), "line " & s))
        ' The unique remark "JE " & s is how the saved header is found, and exactly one header
        ' must exist.
        Dim h = Db.Table("SELECT transID, transNo, status FROM jeh WHERE remarks = @p0", "JE " & s)
        Assert.Equal(1, h.Rows.Count)
        Assert.Equal("Open", h.Rows(0)("status"))
        Dim transNo = CStr(h.Rows(0)("transNo"))
        ' A posted entry gets a number of branch 000 followed by six digits, for example
        ' JE-000-000123.
        Assert.Matches("^JE-000-\d{6}$", transNo)
        ' Ordering by LineID puts grid row 0 first, so Rows(0) is the debit line and Rows(1) is
        ' the credit line.
        Dim lines = Db.Table("SELECT Account, Debit, Credit, SYSDeb, SYSCred, remarks FROM jel WHERE transID = @p0 ORDER BY LineID", h.Rows(0)("transID"))
        Assert.Equal(2, lines.Rows.Count)
        Assert.Equal(1500D, Num(lines.Rows(0)("Debit")))
        Assert.Equal(1500D, Num(lines.Rows(1)("Credit")))
        Assert.Equal(30D, Num(lines.Rows(0)("SYSDeb")))
        Assert.Equal(30D, Num(lines.Rows(1)("SYSCred")))
        Assert.Equal("line " & s, lines.Rows(0)("remarks"))

        ' A line's tax code that has since been deactivated still opens, kept in the line's list.
        Db.Execute("INSERT INTO taxgroup (code, name, category, rate, isactive) VALUES (@p0, @p0, 'O', 12, 0)", "JT" & s)
        Db.Execute("UPDATE jel SET vatCode = @p1 WHERE transID = @p0 AND LineID = 0", h.Rows(0)("transID"), "JT" & s)

        b.Get("Financials/JournalEntryListForm.aspx")
        ' Searching by the number leaves the entry as the first result, which Select$0 then opens.
        b.Click("btnSearch", F("txtSearch", transNo))
        Assert.Contains(">" & transNo & "<", b.Html)
        b.PostBack("gvList", "Select$0")
        Assert.Equal(transNo, b.Text("txtTransNo"))
        ' The reopened grid shows amounts with thousands separators and two decimals.
        Assert.Contains("value=""1,500.00""", b.Html)
        ' This match expects the rendered option to write its selected attribute before its value.
        Assert.Contains("selected=""selected"" value=""JT" & s & """", b.Html)
    End Sub

    <Fact>
    Public Sub JournalEntryRejectsUnbalancedLinesAndMissingReference()
        Dim s = Suffix()
        Dim b = NewJournalEntryWithTwoAccounts()
        ' The debit of 500 and credit of 300 differ, so Post must refuse the entry.
        b.Click("btnPost", F("txtRemarks", "JU " & s, "txtRef1", "R" & s,
                             RowField("gvList", 0, "txtDebit"), "500", RowField("gvList", 1, "txtCredit"), "300"))
        ' Alerts reads only the page that the last click returned, so each check follows its own
        ' click.
        Assert.Contains("Total Debit and Credit are Not Equal", Alerts(b))
        ' The totals are now equal but ref 1 is empty. This shows that the reference is checked
        ' separately from the balance.
        b.Click("btnPost", F("txtRemarks", "JU " & s, "txtRef1", "",
                             RowField("gvList", 0, "txtDebit"), "300", RowField("gvList", 1, "txtCredit"), "300"))
        Assert.Contains("Please enter ref 1.", Alerts(b))
        ' Neither refused post may have left a header, whatever its status.
        Assert.Equal(0L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM jeh WHERE remarks = @p0", "JU " & s)))
    End Sub

    <Fact>
    Public Sub JournalEntryWithNoLinesAsksForALine()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/JournalEntryListForm.aspx")
        b.Click("btnNewJE")
        ' No accounts were added, so the grid is empty when Post is clicked.
        b.Click("btnPost", F("txtRemarks", "JN " & s, "txtRef1", "R" & s))
        ' The refusal must come back as a normal page, not as a server error status.
        Assert.Equal(Net.HttpStatusCode.OK, b.Status)
        Assert.Contains("Please add an item line first before posting.", Alerts(b))
    End Sub

    <Fact>
    Public Sub JournalEntryDraftKeepsItsLinesWhenPosted()
        Dim s = Suffix()
        Dim b = NewJournalEntryWithTwoAccounts()
        ' The draft keeps debit 700 and credit 700 with SC 70 on each side.
        b.Click("btnSaveAsDraft", F("txtRemarks", "JD " & s, "txtRef1", "R" & s,
                                    RowField("gvList", 0, "txtDebit"), "700", RowField("gvList", 1, "txtCredit"), "700",
                                    RowField("gvList", 0, "txtDebitSC"), "70", RowField("gvList", 1, "txtCreditSC"), "70"))
        Dim draft = Db.Table("SELECT transID, transNo, draftNo, status FROM jeh WHERE remarks = @p0", "JD " & s)
        Assert.Equal("Draft", draft.Rows(0)("status"))
        ' A draft gets no transaction number. Its number is stored in draftNo and shown in the
        ' same txtTransNo box.
        Assert.Equal("", draft.Rows(0)("transNo"))
        Assert.Equal(b.Text("txtTransNo"), draft.Rows(0)("draftNo"))
        Assert.Equal(2L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM jel WHERE transID = @p0", draft.Rows(0)("transID"))))

        ' the lines as edited in the grid before posting are the ones posted
        b.Click("btnEdit")
        ' Only the debit and credit are posted again. The SC fields go back with the values the
        ' page shows, which is why the sum of SYSDeb below stays 70.
        b.Click("btnPost", F(RowField("gvList", 0, "txtDebit"), "800", RowField("gvList", 1, "txtCredit"), "800"))
        ' The same transID is read again, because posting turns the draft row itself into the
        ' entry instead of adding a new one.
        Dim posted = Db.Table("SELECT transNo, status FROM jeh WHERE transID = @p0", draft.Rows(0)("transID"))
        Assert.Equal("Open", posted.Rows(0)("status"))
        Assert.Equal(posted.Rows(0)("transNo"), b.Text("txtTransNo"))
        Assert.Equal(2L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM jel WHERE transID = @p0", draft.Rows(0)("transID"))))
        ' Row 0 has the only debit, so the sum equals the new 800.
        Assert.Equal(800D, Num(Db.Scalar("SELECT sum(Debit) FROM jel WHERE transID = @p0", draft.Rows(0)("transID"))))
        Assert.Equal(70D, Num(Db.Scalar("SELECT sum(SYSDeb) FROM jel WHERE transID = @p0", draft.Rows(0)("transID"))))
    End Sub

    <Fact>
    Public Sub JournalEntryDraftOpensFromTheList()
        Dim s = Suffix()
        Dim b = NewJournalEntryWithTwoAccounts()
        b.Click("btnSaveAsDraft", F("txtRemarks", "JO " & s, "txtRef1", "R" & s,
                                    RowField("gvList", 0, "txtDebit"), "400", RowField("gvList", 1, "txtCredit"), "400"))
        ' The draft number is read from the database and then used as the key to find the row in
        ' the list.
        Dim draftNo = CStr(Db.Scalar("SELECT draftNo FROM jeh WHERE remarks = @p0", "JO " & s))
        b.Get("Financials/JournalEntryListForm.aspx")
        ' OpenRow pages through the list grid until a row shows the draft number, then posts that
        ' row's Select.
        OpenRow(b, draftNo)
        Assert.Equal(Net.HttpStatusCode.OK, b.Status)
        Assert.Equal(draftNo, b.Text("txtTransNo"))
        Assert.Equal("JO " & s, b.Text("txtRemarks"))
        Assert.Contains("value=""400.00""", b.Html)

        ' lines edited in the reopened draft are saved with it
        b.Click("btnEdit")
        ' The edited lines are saved with Save as Draft again, not with Post, so the record stays
        ' a draft.
        b.Click("btnSaveAsDraft", F(RowField("gvList", 0, "txtDebit"), "450", RowField("gvList", 1, "txtCredit"), "450"))
        Assert.Contains("Record Successfully Updated!", Alerts(b))
        ' Joining on draftNo counts the lines of this draft only. The two lines must now total a
        ' debit of 450.
        Dim lines = Db.Table("SELECT count(*) AS n, sum(l.Debit) AS debit FROM jel l JOIN jeh h ON h.transID = l.transID WHERE h.draftNo = @p0", draftNo)
        Assert.Equal(2L, Convert.ToInt64(lines.Rows(0)("n")))
        Assert.Equal(450D, Num(lines.Rows(0)("debit")))
    End Sub

    <Fact>
    Public Sub JournalEntryGoesForApprovalWhenATemplateListsTheUser()
        Dim s = Suffix()
        ' Picks a template code above every existing one. For example, a max of 5 and s = 12345
        ' give 5 + 1000 + 345 = 1350.
        Dim wtm = Convert.ToInt64(Db.Scalar("SELECT ifnull(max(wtmCode),0) + 1000 + @p0 FROM apptemp", CInt(s) Mod 1000))
        ' The template is active for objType 51, the same value the appstatus check below filters
        ' on.
        Db.Execute("INSERT INTO apptemp (wtmCode, name, objType, isActive) VALUES (@p0, @p1, 51, 1)", wtm, "JE approval " & s)
        ' Lists manager as an originator of the template, so entries posted by manager fall under
        ' it.
        Db.Execute("INSERT INTO apptemp1 (WtmCode, UserID) SELECT @p0, userid FROM users WHERE usercd = 'manager'", wtm)
        ' Adds one stage, "S"&s, that needs one approval and one rejection.
        Db.Execute("INSERT INTO apptemp2 (wtmCode, wstcode, sortID, MaxReqr, MaxRejReqr) VALUES (@p0, @p1, 1, 1, 1)", wtm, "S" & s)
        ' Makes manager the approver of that stage.
        Db.Execute("INSERT INTO apptemp3 (wtmCode, wstCode, UserID) SELECT @p0, @p1, userid FROM users WHERE usercd = 'manager'", wtm, "S" & s)
        Try
            Dim b = NewJournalEntryWithTwoAccounts()
            b.Click("btnPost", F("txtRemarks", "JA " & s, "txtRef1", "R" & s,
                                 RowField("gvList", 0, "txtDebit"), "200", RowField("gvList", 1, "txtCredit"), "200"))
            ' Post now shows the approval dialog instead of saving, so no header exists yet.
            Assert.Contains("ShowForApproval();", b.Html)
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM jeh WHERE remarks = @p0", "JA " & s)))
            ' A draft that fails to save (a bad posting date) is not sent for approval.
            Dim posting = b.Text("txtPostingDate")
            ' The month 13 makes the draft save fail, and no approval notification with this
            ' remark may exist.
            b.Click("btnForApproval", F("txtApprovalRemarks", "unsaved " & s, "txtPostingDate", "13/45/2020"))
            Assert.Equal(0L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM alertnotification WHERE UserText = @p0", "unsaved " & s)))
            ' Sending for approval saves the entry as a draft with approvalStat 1 and one pending
            ' ('P') appstatus row keyed by its draft number.
            b.Click("btnForApproval", F("txtApprovalRemarks", "please approve " & s, "txtPostingDate", posting))
            Dim draft = Db.Table("SELECT draftNo, status, approvalStat FROM jeh WHERE remarks = @p0", "JA " & s)
            Assert.Equal("Draft", draft.Rows(0)("status"))
            Assert.Equal(1, Convert.ToInt32(draft.Rows(0)("approvalStat")))
            Assert.Equal(1L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM appstatus WHERE objType = 51 AND transNo = @p0 AND status = 'P'", draft.Rows(0)("draftNo"))))
        Finally
            ' Child rows are deleted before the template row. Removing the template keeps later
            ' journal-entry posts by manager from being sent for approval.
            For Each t In {"apptemp3", "apptemp2", "apptemp1"}
                Db.Execute("DELETE FROM " & t & " WHERE wtmCode = @p0", wtm)
            Next
            Db.Execute("DELETE FROM apptemp WHERE wtmCode = @p0", wtm)
        End Try
    End Sub

    <Fact>
    Public Sub JournalEntryLineTakesACostCenterFromTheDimensionSearch()
        Dim s = Suffix()
        ' Adds an active, unlocked cost center in dimension 1, which the dimension search can find
        ' by its code.
        Db.Execute("INSERT INTO costcenter (prcCode, prcName, dimcode, isActive, locked) VALUES (@p0, @p1, '1', 1, 0)", "DC" & s, "Dim center " & s)
        Dim b = NewJournalEntryWithTwoAccounts()
        ' txtDimCode picks the dimension, txtRow names grid row 0 as the line to fill, and the
        ' search text narrows the results to this cost center.
        b.Click("btnSearchDimension", F("txtDimCode", "1", "txtRow", "0", "txtSearchDimension", "DC" & s))
        Assert.Contains("Dim center " & s, b.Html)
        b.PostBack("gvDimensionList", "Select$0")
        b.Click("btnPost", F("txtRemarks", "JC " & s, "txtRef1", "R" & s,
                             RowField("gvList", 0, "txtDebit"), "90", RowField("gvList", 1, "txtCredit"), "90"))
        Assert.Equal("DC" & s, Db.Scalar("SELECT l.ocrcode FROM jel l JOIN jeh h ON h.transID = l.transID WHERE h.remarks = @p0 AND l.LineID = 0", "JC " & s))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' Set-up: dimensions, cost centers, tax groups, withholding tax, currencies, payment terms,
    ' other tenders, expense types
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub DimensionsAreRenamedAndActivated()
        Dim s = Suffix()
        ' Dimension rows are shared set-up, so Dimension 5 is read first and restored in Finally
        ' whatever the test does.
        Dim before = Db.Table("SELECT DimDesc, dimActive FROM dimension WHERE dimName = 'Dimension 5'")
        Try
            Dim b = LoggedIn()
            b.Get("Financials/DimensionForm.aspx")
            b.Click("btnEdit")
            ' The form names its fields by dimension number. txtDimensionName5 and chkActivated5
            ' both belong to Dimension 5.
            b.Click("btnPost", F("txtDimensionName5", "Project " & s, "chkActivated5", "on"))
            Assert.Contains("Record Successfully Saved!", Alerts(b))
            Dim after = Db.Table("SELECT DimDesc, dimActive FROM dimension WHERE dimName = 'Dimension 5'")
            Assert.Equal("Project " & s, after.Rows(0)("DimDesc"))
            Assert.Equal(1, Convert.ToInt32(after.Rows(0)("dimActive")))

            b.Click("btnEdit")
            ' A name of a single space is refused like an empty one.
            b.Click("btnPost", F("txtDimensionName3", " "))
            Assert.Contains("Please enter a description for Dimension 3.", Alerts(b))
        Finally
            ' Writes back the description and the active flag read before the test, including a
            ' NULL read as DBNull.
            Db.Execute("UPDATE dimension SET DimDesc = @p0, dimActive = @p1 WHERE dimName = 'Dimension 5'", before.Rows(0)("DimDesc"), before.Rows(0)("dimActive"))
        End Try
    End Sub

    <Fact>
    Public Sub CostCenterIsCreatedPerDimensionFoundAndEdited()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/CostCenterListForm.aspx")
        b.Click("btnNew")
        ' The date is posted as MM/dd/yyyy, so 01/01/2024 must be stored as 1 January 2024.
        b.Click("btnPost", F("txtPrcCode", "CC" & s, "txtName", "Sales " & s, "cboDimension", "2", "cboCostCenterType", "PROJ", "txtValidFrom", "01/01/2024"))
        Dim row = Db.Table("SELECT prcName, dimcode, ccTypeCode, validFrom FROM costcenter WHERE prcCode = @p0", "CC" & s)
        Assert.Equal("2", row.Rows(0)("dimcode"))
        Assert.Equal("PROJ", row.Rows(0)("ccTypeCode"))
        Assert.Equal(New DateTime(2024, 1, 1), CDate(row.Rows(0)("validFrom")))

        b.Get("Financials/CostCenterListForm.aspx")
        b.Click("btnSearch", F("txtSearch", "CC" & s))
        Assert.Contains("Sales " & s, b.Html)
        ' The search by the unique code leaves the new cost center as the first row.
        b.PostBack("gvList", "Select$0")
        Assert.Equal("CC" & s, b.Text("txtPrcCode"))
        b.Click("btnEdit")
        ' Only the name is changed. Every other field goes back with the value the page shows.
        b.Click("btnPost", F("txtName", "Service " & s))
        Assert.Equal("Service " & s, Db.Scalar("SELECT prcName FROM costcenter WHERE prcCode = @p0", "CC" & s))

        b.Get("Financials/CostCenterListForm.aspx")
        b.Click("btnNew")
        ' A second New with the same code must be refused, not saved over the first row.
        b.Click("btnPost", F("txtPrcCode", "CC" & s, "txtName", "Again", "cboDimension", "1"))
        Assert.Contains("Code already exists.", Alerts(b))
    End Sub

    <Fact>
    Public Sub TaxGroupIsCreatedListedAndEdited()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/TaxGroupListForm.aspx")
        b.Click("btnNew")
        ' Every field is valid except the rate, so the alert can only come from the rate check.
        b.Click("btnPost", F("txtCode", "TG" & s, "txtName", "VAT " & s, "cboCategory", "O", "txtRate", "abc", "txtEffectivity", "01/15/2024", "txtAccount", "21000"))
        Assert.Contains("Please enter a valid numeric value for Rate (%).", Alerts(b))
        b.Click("btnPost", F("txtCode", "TG" & s, "txtName", "VAT " & s, "cboCategory", "O", "txtRate", "12", "txtEffectivity", "01/15/2024", "txtAccount", "21000"))
        Assert.Equal(12D, Num(Db.Scalar("SELECT rate FROM taxgroup WHERE code = @p0", "TG" & s)))

        b.Get("Financials/TaxGroupListForm.aspx")
        b.Click("btnSearch", F("txtSearch", "TG" & s))
        ' Category 'O' is listed as "Output", and the rate is shown with two decimals.
        Assert.Contains("<td>Output</td><td>12.00</td>", b.Html)
        b.PostBack("gvList", "Select$0")
        b.Click("btnEdit")
        ' Only the rate is posted, and the remaining fields keep their page values.
        b.Click("btnPost", F("txtRate", "10"))
        Assert.Equal(10D, Num(Db.Scalar("SELECT rate FROM taxgroup WHERE code = @p0", "TG" & s)))
    End Sub

    <Fact>
    Public Sub WithholdingTaxCodeIsCreatedOnce()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/WithHoldingTaxListForm.aspx")
        b.Click("btnNew")
        ' The same dictionary is posted twice, so the second save tries to create exactly the same
        ' code.
        Dim fields = F("txtWTCode", "WT" & s, "txtWTName", "EWT " & s, "cboCategory", "I", "txtRate", "2", "txtEffectivity", "01/15/2024",
                       "cboBaseType", "N", "txtBaseAmount", "100", "cboRoundingType", "N", "txtOfficialCode", "WC158", "txtAccount", "21500")
        b.Click("btnPost", fields)
        Dim row = Db.Table("SELECT WtName, Rate, BaseType, PrctBsAmnt FROM withholdingtax WHERE wtcode = @p0", "WT" & s)
        Assert.Equal("EWT " & s, row.Rows(0)("WtName"))
        Assert.Equal(2D, Num(row.Rows(0)("Rate")))
        Assert.Equal("N", row.Rows(0)("BaseType"))

        b.Get("Financials/WithHoldingTaxListForm.aspx")
        b.Click("btnSearch", F("txtSearch", "WT" & s))
        Assert.Contains("EWT " & s, b.Html)
        b.Click("btnNew")
        ' New is clicked from the list page after the search. Posting the same code again must
        ' leave one row.
        b.Click("btnPost", fields)
        Assert.Equal(1L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM withholdingtax WHERE wtcode = @p0", "WT" & s)))
    End Sub

    <Fact>
    Public Sub CurrencyIsCreatedEditedAndDeleted()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/CurrencyListForm.aspx")
        b.Click("btnNew")
        ' This form reports through the popup label, not AlertMessage, so the test reads
        ' lblMessagePopupText.
        b.Click("btnSave", F("txtCode", "X" & s, "txtName", ""))
        Assert.Equal("Please enter a Name", b.Text("lblMessagePopupText"))
        b.Click("btnSave", F("txtCode", "X" & s, "txtName", "Dollar " & s))
        Assert.Equal("Record Successfully Updated!", b.Text("lblMessagePopupText"))
        ' Edit follows the save directly, so the save must have left the new currency loaded in
        ' the form.
        b.Click("btnEdit")
        b.Click("btnSave", F("txtName", "Euro " & s))
        Assert.Equal("Euro " & s, Db.Scalar("SELECT currencyName FROM currencies WHERE currencyCode = @p0", "X" & s))

        b.Get("Financials/CurrencyListForm.aspx")
        b.Click("btnSearch", F("txtSearch", "X" & s))
        Assert.Contains("Euro " & s, b.Html)
        b.PostBack("gvList", "Select$0")
        ' Deleting returns to the list. The currency is then hidden there but keeps its row, with
        ' isactive set to 0.
        b.Click("btnDelete")
        Assert.EndsWith("CurrencyListForm.aspx", b.Url)
        Assert.DoesNotContain("Euro " & s, b.Html)
        Assert.Equal(0, Convert.ToInt32(Db.Scalar("SELECT isactive FROM currencies WHERE currencyCode = @p0", "X" & s)))
    End Sub

    <Fact>
    Public Sub PaymentTermsSplitTheInstallments()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/PaymentTermsListForm.aspx")
        b.Click("btnNewItem")
        ' "x" is not a number, and the refusal names the field Start (months).
        b.Click("btnPost", F("txtPaymentTermsCode", "PT" & s, "txtStartMonths", "x"))
        Assert.Contains("Please enter a valid numeric value for Start (months).", Alerts(b))
        ' txtNoOfInstallments is not a button, so Click posts it as the __doPostBack target. The
        ' form rebuilds the installment schedule from these fields before Post is clicked.
        b.Click("txtNoOfInstallments", F("txtPaymentTermsCode", "PT" & s, "cboDueDateBasedOn", "Posting Date", "txtStartMonths", "0", "txtStartDays", "30", "txtNoOfInstallments", "3"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Dim schedule = Db.Table("SELECT months, percentage FROM paymenttermsschedule WHERE paymentTermsCode = @p0 ORDER BY months", "PT" & s)
        Assert.Equal(3, schedule.Rows.Count)
        ' Three installments split 100 as 33.33, 33.33 and 33.34, so the last takes the remainder
        ' and the total stays 100.
        Assert.Equal(33.33D, Num(schedule.Rows(0)("percentage")))
        Assert.Equal(33.34D, Num(schedule.Rows(2)("percentage")))
        ' The header is keyed by paymentTypeCode, although the schedule uses paymentTermsCode for
        ' the same code.
        Assert.Equal("Posting Date", Db.Scalar("SELECT DueDateBasedOn FROM paymentterms WHERE paymentTypeCode = @p0", "PT" & s))

        b.Get("Financials/PaymentTermsListForm.aspx")
        b.Click("btnSearch", F("txtSearch", "PT" & s))
        b.PostBack("gvList", "Select$0")
        b.Click("btnEdit")
        ' Rebuilding with two installments replaces the old schedule. The count of 2 shows that
        ' none of the three old rows is left.
        b.Click("txtNoOfInstallments", F("txtNoOfInstallments", "2"))
        b.Click("btnPost")
        Assert.Equal(50D, Num(Db.Scalar("SELECT max(percentage) FROM paymenttermsschedule WHERE paymentTermsCode = @p0", "PT" & s)))
        Assert.Equal(2L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM paymenttermsschedule WHERE paymentTermsCode = @p0", "PT" & s)))
        ' Add New from the saved record shows Post again and saves the next one
        b.Click("btnAddNew")
        ' The record saved from Add New gets a single installment of 100 percent.
        b.Click("txtNoOfInstallments", F("txtPaymentTermsCode", "PU" & s, "cboDueDateBasedOn", "Posting Date", "txtStartMonths", "0", "txtStartDays", "0", "txtNoOfInstallments", "1"))
        b.Click("btnPost")
        Assert.Equal(100D, Num(Db.Scalar("SELECT percentage FROM paymenttermsschedule WHERE paymentTermsCode = @p0", "PU" & s)))
    End Sub

    <Fact>
    Public Sub OtherTenderTakesItsAccountFromTheGLSearch()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/OtherTenderListForm.aspx")
        b.Click("btnNewBranch")
        ' Saving without a G/L account must be refused before anything is written.
        b.Click("btnSave", F("txtTenderName", "Voucher " & s))
        Assert.Contains("Please select a GL Account.", Alerts(b))
        b.Click("btnSearchGLAccounts", F("txtSearchGLAccounts", "Credit Card"))
        ' The name and the credit-card flag are posted with the row select, so they are not lost
        ' in that postback. The first result of the "Credit Card" search is expected to be 11500.
        b.PostBack("gvGLAccountsList", "Select$0", F("txtTenderName", "Voucher " & s, "cboIsCreditCard", "1"))
        Assert.Equal("11500", b.Text("txtGLAccountCode"))
        b.Click("btnSave")
        Dim row = Db.Table("SELECT tenderID, glAccount, isCreditCard FROM othertenders WHERE tenderName = @p0", "Voucher " & s)
        Assert.Equal("11500", row.Rows(0)("glAccount"))
        Assert.Equal(1, Convert.ToInt32(row.Rows(0)("isCreditCard")))
        ' Add New, Save, then Edit and Save again: the second save edits the tender just added
        b.Click("btnAdd")
        ' txtGLAccountCode is posted directly, without a G/L search.
        b.Click("btnSave", F("txtTenderName", "Coupon " & s, "txtGLAccountCode", "11500"))
        b.Click("btnEdit")
        b.Click("btnSave", F("txtTenderName", "Token " & s))
        ' Exactly one of the two names exists afterwards, so the second save renamed the tender
        ' instead of adding one.
        Assert.Equal(1L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM othertenders WHERE tenderName IN (@p0, @p1)", "Coupon " & s, "Token " & s)))
        ' The tender ID shown on the page is the one whose name is now "Token " & s.
        Assert.Equal("Token " & s, Db.Scalar("SELECT tenderName FROM othertenders WHERE tenderID = @p0", b.Text("txtTenderID")))

        b.Get("Financials/OtherTenderListForm.aspx")
        b.Click("btnSearch", F("txtSearch", "Voucher " & s))
        ' The list shows the G/L account's name, not its code.
        Assert.Contains("Credit Card Receivable", b.Html)
        b.PostBack("gvList", "Select$0")
        b.Click("btnEdit")
        b.Click("btnSave", F("txtTenderName", "Gift " & s))
        ' The tender ID read after the first save shows that this edit changed the same row.
        Assert.Equal("Gift " & s, Db.Scalar("SELECT tenderName FROM othertenders WHERE tenderID = @p0", row.Rows(0)("tenderID")))
    End Sub

    <Fact>
    Public Sub ExpenseTypeIsCreatedOnHold()
        Dim s = Suffix()
        Dim b = LoggedIn()
        b.Get("Financials/ExpenseTypeListForm.aspx")
        b.Click("btnNewBranch")
        ' An empty code is refused, and the message appears in the popup label.
        b.Click("btnSave", F("txtCode", "", "txtName", "Fuel " & s))
        Assert.Equal("Please enter a code.", b.Text("lblMessagePopupText"))
        b.Click("btnSave", F("txtCode", "EX" & s, "txtName", "Fuel " & s, "chkHold", "on"))
        Assert.Equal("Record Successfully Saved!", b.Text("lblMessagePopupText"))
        ' A ticked chkHold is stored as onHold = 1.
        Assert.Equal(1, Convert.ToInt32(Db.Scalar("SELECT onHold FROM expensetype WHERE expCode = @p0", "EX" & s)))
        b.Get("Financials/ExpenseTypeListForm.aspx")
        b.Click("btnSearch", F("txtSearch", "Fuel " & s))
        ' The list shows on hold as "Yes", in the cell right after the name.
        Assert.Contains("<td>Fuel " & s & "</td><td>Yes</td>", b.Html)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' Incoming and outgoing payments
    ' ---------------------------------------------------------------------------------------------

    ''' <summary>Opens a new incoming payment for the customer and applies the payments to its two invoices.</summary>
    Private Shared Function IncomingPaymentFor(customer As String, s As String, payment1 As String, payment2 As String) As Browser
        ' Payment lines not yet posted wait under the user's code: a test stopped half-way leaves none behind.
        Db.Execute("DELETE FROM incomingpaymentl WHERE transno = 'manager' AND addedbyuser = 'manager'")
        ' Each call opens its own logged-in session, after the pending lines have been removed.
        Dim b = LoggedIn()
        b.Get("Banking/IncomingPaymentListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", F("txtSearchCustomer", customer))
        ' Selecting the first customer result loads that customer's open invoices into gvList.
        b.PostBack("gvCustomerList", "Select$0")
        Assert.Equal(customer, b.Text("txtCustomerCode"))
        ' The grid's order of the two invoices is not assumed. Each invoice's row is found by its
        ' number.
        Dim first = RowOf(b, "gvList", ArNo(s, 1)), second = RowOf(b, "gvList", ArNo(s, 2))
        ' Both rows are ticked, and each gets its own payment amount in the same Apply post.
        b.Click("btnApply", F(RowField("gvList", first, "chkRow"), "on", RowField("gvList", first, "txtPayment"), payment1,
                              RowField("gvList", second, "chkRow"), "on", RowField("gvList", second, "txtPayment"), payment2))
        Return b
    End Function

    <Fact>
    Public Sub IncomingPaymentPaysInvoicesByCashAndChequeAndPrints()
        Dim s = Suffix()
        Dim customer = ArFixture(s, 1000, 500)
        Dim b = IncomingPaymentFor(customer, s, "1000", "200")
        ' Payments of 1000 and 200 give a total amount due of 1,200.00.
        Assert.Equal("1,200.00", b.Text("txtTotalAmountDue"))
        ' Cash of 700 and a cheque of 500 together make the 1,200.00 that the down payment field
        ' shows.
        b.Click("btnSavePaymentCash", F("cboGLAccountCash", "10100", "txtPaymentCashAmount", "700"))
        b.Click("btnSavePaymentCheque", F("cboGLAccountCheque", "10300", "txtPaymentChequeDueDate", Today(), "cboPaymentChequeBank", "FB",
                                          "txtPaymentChequeBankBranch", "Main", "txtPaymentChequeAccountNo", "AC" & s, "txtPaymentChequeNo", "CH" & s, "txtPaymentChequeAmount", "500"))
        Assert.Equal("1,200.00", b.Text("txtDownPayment"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.Matches("^InPay-000-\d{6}$", transNo)
        ' Invoice 1 is paid in full, so its balance is 0 and its status is Closed.
        Assert.Equal(0D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 1))))
        Assert.Equal("Closed", Db.Scalar("SELECT status FROM invoiceh WHERE transNo = @p0", ArNo(s, 1)))
        ' Invoice 2 keeps 500 - 200 = 300.
        Assert.Equal(300D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 2))))
        ' Both payment lines, cash and cheque, are saved under the new number and are not yet
        ' deposited.
        Assert.Equal(2L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM incomingpaymentl WHERE transno = @p0 AND isDeposit = 0", transNo)))

        b.Get("Banking/IncomingPaymentListForm.aspx")
        b.Click("btnSearch", F("txtSearch", customer))
        Assert.Contains(">" & transNo & "<", b.Html)
        b.PostBack("gvList", "Select$0")
        Assert.Equal(transNo, b.Text("txtTransNo"))
        ' The opened payment's page carries the print link for it.
        Assert.Contains("PrintReportForm.aspx?m=45&l=", b.Html)
        ' The report is requested with the same cookie session right after the payment was opened.
        ' A GET stores the body in Html, so the PDF header can be checked there.
        b.Get("Reports/rptIncomingPayment.aspx")
        Assert.EndsWith("DisplayPrintForm.aspx", b.Url)
        Assert.StartsWith("%PDF", b.Html)
    End Sub

    <Fact>
    Public Sub IncomingPaymentTakesCardBankTransferAndOtherTender()
        Dim s = Suffix()
        Dim customer = ArFixture(s, 300, 600)
        ' Two tenders are added directly: a credit card posting to 11500 and a voucher posting to
        ' 60000.
        Db.Execute("INSERT INTO othertenders (tenderName, glAccount, isCreditCard) VALUES (@p0, '11500', 1)", "Card " & s)
        Db.Execute("INSERT INTO othertenders (tenderName, glAccount, isCreditCard) VALUES (@p0, '60000', 0)", "Voucher " & s)
        ' Their IDs are read back by name, because the dropdown values are the tender IDs.
        Dim card = CStr(Db.Scalar("SELECT tenderID FROM othertenders WHERE tenderName = @p0", "Card " & s))
        Dim voucher = CStr(Db.Scalar("SELECT tenderID FROM othertenders WHERE tenderName = @p0", "Voucher " & s))
        Dim b = IncomingPaymentFor(customer, s, "300", "600")
        ' Choosing the card type is sent as that dropdown's postback, which fills in the card's
        ' G/L account.
        b.Click("cboCreditCardType", F("cboCreditCardType", card))
        Assert.Equal("11500", b.Text("txtGLCreditCard"))
        b.Click("btnSavePaymentCreditCard", F("txtPaymentCreditCardAmountDue", "300"))
        ' An empty transfer reference is refused. The message is looked for in the page text, not
        ' through Alerts.
        b.Click("btnSavePaymentBankTransfer", F("cboGLAccountBankTransfer", "10200", "txtPaymentTransferDate", Today(), "txtPaymentBankTransferReference", "", "txtPaymentBankTransferAmount", "500"))
        Assert.Contains("Please enter a bank transfer reference.", b.Html)
        b.Click("btnSavePaymentBankTransfer", F("cboGLAccountBankTransfer", "10200", "txtPaymentTransferDate", Today(), "txtPaymentBankTransferReference", "BT" & s, "txtPaymentBankTransferAmount", "500"))
        b.Click("cboTenderType", F("cboTenderType", voucher))
        Assert.Equal("60000", b.Text("txtGLAccount"))
        b.Click("btnSavePaymentOthers", F("txtPaymentOthersAmount", "100"))
        ' The card's 300, the transfer's 500 and the voucher's 100 make 900, which is 300 + 600
        ' due.
        Assert.Equal("900.00", b.Text("txtDownPayment"))
        b.Click("btnPost")
        ' Ordering by ip1ID keeps the order in which the lines were saved: card, then transfer,
        ' then voucher.
        Dim lines = Db.Table("SELECT paytype, glAccount, payamnt, bankTransferReference FROM incomingpaymentl WHERE transno = @p0 ORDER BY ip1ID", b.Text("txtTransNo"))
        Assert.Equal(3, lines.Rows.Count)
        Assert.Equal("11500", lines.Rows(0)("glAccount"))
        Assert.Equal("BT" & s, lines.Rows(1)("bankTransferReference"))
        Assert.Equal("60000", lines.Rows(2)("glAccount"))
        Assert.Equal("Closed", Db.Scalar("SELECT status FROM invoiceh WHERE transNo = @p0", ArNo(s, 2)))
    End Sub

    <Fact>
    Public Sub IncomingPaymentMustMatchTheAmountDueAndCanBeCancelled()
        Dim s = Suffix()
        Dim customer = ArFixture(s, 800, 100)
        Dim b = IncomingPaymentFor(customer, s, "800", "100")
        ' Cash of 850 against 900 due (800 + 100) must be refused at Post.
        b.Click("btnSavePaymentCash", F("cboGLAccountCash", "10100", "txtPaymentCashAmount", "850"))
        b.Click("btnPost")
        Assert.Contains("Total amount due and Total payment is not equal.", Alerts(b))
        ' FieldName finds the link's full name in its __doPostBack call. The empty argument is
        ' sent as that link's own click does, and the click removes the saved cash line.
        b.PostBack(b.FieldName("lnkDeletePay"), "")
        b.Click("btnSavePaymentCash", F("cboGLAccountCash", "10100", "txtPaymentCashAmount", "900"))
        b.Click("btnPost")
        ' The number shown after the successful post is the one that the list search and the
        ' cancellation use.
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(0D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 1))))

        b.Get("Banking/IncomingPaymentListForm.aspx")
        b.Click("btnSearch", F("txtSearch", transNo))
        b.PostBack("gvList", "Select$0")
        ' Cancelling puts invoice 1 back to its full 800 and to Open.
        b.Click("btnCancel")
        Assert.Contains("Cancelled Successfully", Alerts(b))
        Assert.Equal("Cancelled", Db.Scalar("SELECT status FROM incomingpaymenth WHERE transNo = @p0", transNo))
        Assert.Equal(800D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 1))))
        Assert.Equal("Open", Db.Scalar("SELECT status FROM invoiceh WHERE transNo = @p0", ArNo(s, 1)))
    End Sub

    <Fact>
    Public Sub CancellingAnIncomingPaymentRestoresTheCreditMemoAndCancelsAnAccountPayment()
        Dim s = Suffix()
        Dim customer = ArFixture(s, 100, 100)
        ' a credit memo of 200 in two schedules of 100, of which the payment applied the first, shown and posted as -100
        Dim memo = "FCM-" & s & "X00000", payment = "FIP-" & s & "X00000", account = "FIA-" & s & "X00000"
        ' The credit memo of 200 has 100 applied. The applied amount is recorded on schedule 1,
        ' and schedule 2 is still open.
        Db.Execute("INSERT INTO arcreditmemoh (transNo, brcode, customercode, transDate, totalPaymentDue, amountBalance, amountPaid, status, invType) " &
                   "VALUES (@p0, '000', @p1, curdate(), 200, 100, 100, 'Open', 'A/R Credit Memo')", memo, customer)
        Db.Execute("INSERT INTO arcreditmemoschedule (transNo, sched, invType, customercode, brcode, transDate, duedate, amountDue, amountBalance, amountPaid) " &
                   "VALUES (@p0, '1', 'A/R Credit Memo', @p1, '000', curdate(), curdate(), 100, 0, 100), (@p0, '2', 'A/R Credit Memo', @p1, '000', curdate(), curdate(), 100, 100, 0)", memo, customer)
        ' Two posted payments of -100 are added. The Customer one is for this customer. The
        ' Account one stores 10100 in customercode, and no schedule is linked to it.
        For Each p In {payment, account}
            Db.Execute("INSERT INTO incomingpaymenth (transNo, status, brcode, docType, customercode, documentDate, transdate, incomingStat, invoiceTransNo, amntdue, amntpaid, remarks) " &
                       "VALUES (@p0, 'Closed', '000', @p1, @p2, curdate(), curdate(), 'Posted', '', -100, -100, '')", p, If(p = payment, "Customer", "Account"), If(p = payment, customer, "10100"))
        Next
        ' Only the Customer payment is linked to memo schedule 1, with negative amounts as the
        ' memo would show.
        Db.Execute("INSERT INTO incomingpaymentschedule (transno, invTransNo, invSched, invDate, dueDate, invType, InvAmount, amountBalance, totalPayment) " &
                   "VALUES (@p0, @p1, '1', curdate(), curdate(), 'A/R Credit Memo', -200, -100, -100)", payment, memo)

        Dim b = LoggedIn()
        ' Each payment is found by its own number and cancelled the same way.
        For Each p In {payment, account}
            b.Get("Banking/IncomingPaymentListForm.aspx")
            b.Click("btnSearch", F("txtSearch", p))
            b.PostBack("gvList", "Select$0")
            b.Click("btnCancel")
            Assert.Contains("Cancelled Successfully", Alerts(b))
            Assert.Equal("Cancelled", Db.Scalar("SELECT status FROM incomingpaymenth WHERE transNo = @p0", p))
        Next
        ' Cancelling the Customer payment must return the memo to its full 200 balance.
        Assert.Equal(200D, Num(Db.Scalar("SELECT amountBalance FROM arcreditmemoh WHERE transNo = @p0", memo)))
        ' No schedule may be left with a balance other than its amount due, or with any amount
        ' paid.
        Assert.Equal(0L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM arcreditmemoschedule WHERE transNo = @p0 AND (amountBalance <> amountDue OR amountPaid <> 0)", memo)))
    End Sub

    <Fact>
    Public Sub OutgoingPaymentPaysBillsByChequeFromABankBranch()
        Dim s = Suffix()
        Dim vendor = ApFixture(s, 800, 300)
        ' Pending outgoing lines wait under 'temp_manager'. Deleting them first keeps lines left
        ' by an earlier run out of this payment.
        Db.Execute("DELETE FROM outgoingpaymentl WHERE transno = 'temp_manager' AND addedbyuser = 'manager'")
        Dim b = LoggedIn()
        b.Get("Banking/outgoingPaymentListForm.aspx")
        b.Click("btnNewBranch")
        ' The vendor is found by name through the field that the form calls txtSearchCustomer.
        b.Click("btnSearchCustomer", F("txtSearchCustomer", "Vendor " & s))
        b.PostBack("gvCustomerList", "Select$0")
        Assert.Equal(vendor, b.Text("txtCustomerCode"))
        Dim second = RowOf(b, "gvList", ApNo(s, 2))
        ' With two rows, 1 - second is the other row. Bill 1 is ticked without an amount, and bill
        ' 2 pays 100, giving a total due of 900 (800 + 100).
        b.Click("btnApply", F(RowField("gvList", 1 - second, "chkRow"), "on", RowField("gvList", second, "chkRow"), "on", RowField("gvList", second, "txtPayment"), "100"))
        Assert.Equal("900.00", b.Text("txtTotalAmountDue"))
        ' Bank and then branch are each sent as their dropdown's postback, in that order. The
        ' cheque line later holds the account number 001-000111-1, which the test never posts.
        b.Click("cboPaymentChequeBank", F("cboPaymentChequeBank", "FB"))
        b.Click("cboPaymentChequeBankBranch", F("cboPaymentChequeBankBranch", "Main"))
        ' The cheque of 600 and the cash of 300 together cover the 900 due.
        b.Click("btnSavePaymentCheque", F("cboGLAccountCheque", "10200", "txtPaymentChequeDueDate", Today(), "txtPaymentChequeNo", "OC" & s, "txtPaymentChequeAmount", "600"))
        b.Click("btnSavePaymentCash", F("cboGLAccountCash", "10100", "txtPaymentCashAmount", "300"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.Matches("^OutPay-000-\d{6}$", transNo)
        Assert.Equal("Closed", Db.Scalar("SELECT status FROM apinvoiceh WHERE transNo = @p0", ApNo(s, 1)))
        ' Bill 2 keeps 300 - 100 = 200.
        Assert.Equal(200D, Num(Db.Scalar("SELECT amountBalance FROM apinvoiceh WHERE transNo = @p0", ApNo(s, 2))))
        Dim cheque = Db.Table("SELECT bankCode, bankBranch, accountNo FROM outgoingpaymentl WHERE transno = @p0 AND paytype = 'Cheque'", transNo)
        Assert.Equal("FB", cheque.Rows(0)("bankCode"))
        Assert.Equal("Main", cheque.Rows(0)("bankBranch"))
        Assert.Equal("001-000111-1", cheque.Rows(0)("accountNo"))

        b.Get("Banking/outgoingPaymentListForm.aspx")
        b.Click("btnSearch", F("txtSearch", vendor))
        b.PostBack("gvList", "Select$0")
        Assert.Equal(transNo, b.Text("txtTransNo"))
        ' The reopened payment still lists bill 2 among what it paid.
        Assert.Contains(ApNo(s, 2), b.Html)
    End Sub

    <Fact>
    Public Sub OutgoingPaymentNeedsAPayment()
        Dim s = Suffix()
        Dim vendor = ApFixture(s, 100, 100)
        Dim b = LoggedIn()
        b.Get("Banking/outgoingPaymentListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", F("txtSearchCustomer", "Vendor " & s))
        b.PostBack("gvCustomerList", "Select$0")
        ' No invoice is applied and no payment is entered, so Post must be refused and no header
        ' written.
        b.Click("btnPost")
        Assert.Contains("Please enter an amount to be paid.", Alerts(b))
        Assert.Equal(0L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM outgoingpaymenth WHERE vendorcode = @p0", vendor)))
    End Sub

    <Fact>
    Public Sub CancellingAnOutgoingPaymentRestoresThePaidScheduleTheCreditMemoAndTheDownPayment()
        Dim s = Suffix()
        Dim vendor = ApFixture(s, 550, 300)
        ' the first bill falls due in two installments; a credit memo of 200 and a down payment invoice of 100 are open
        Db.Execute("UPDATE apinvoiceschedule SET amountDue = 300, amountBalance = 300 WHERE transNo = @p0", ApNo(s, 1))
        Db.Execute("INSERT INTO apinvoiceschedule (transNo, sched, invType, vendorcode, brcode, transDate, duedate, amountDue, amountBalance, amountpaid, dtAdded) " &
                   "VALUES (@p0, 2, 'A/P Invoice', @p1, '000', curdate(), curdate(), 250, 250, 0, now())", ApNo(s, 1), vendor)
        Dim memo = "FCM-" & s & "X00000"
        ' An open A/P credit memo of 200, with one schedule, is added for the same vendor.
        Db.Execute("INSERT INTO apcreditmemoh (transNo, brcode, vendorcode, transDate, totalPaymentDue, amountBalance, amountPaid, status, invType) " &
                   "VALUES (@p0, '000', @p1, curdate(), 200, 200, 0, 'Open', 'A/P Credit Memo')", memo, vendor)
        Db.Execute("INSERT INTO apcreditmemoschedule (transNo, sched, invType, vendorcode, brcode, transDate, duedate, amountDue, amountBalance, amountpaid, dtAdded) " &
                   "VALUES (@p0, '1', 'A/P Credit Memo', @p1, '000', curdate(), curdate(), 200, 200, 0, now())", memo, vendor)
        Dim dp = "FDP-" & s & "X00000"
        ' An open down payment invoice of 100 has remainingDP 0. The payment should raise
        ' remainingDP to 100.
        Db.Execute("INSERT INTO apdownpaymentinvoiceh (transNo, brcode, vendorcode, transDate, totalPaymentDue, amountBalance, amountPaid, remainingDP, status, invType) " &
                   "VALUES (@p0, '000', @p1, curdate(), 100, 100, 0, 0, 'Open', 'A/P Downpayment Invoice')", dp, vendor)
        Db.Execute("INSERT INTO apdownpaymentinvoiceschedule (transNo, sched, invType, vendorcode, brcode, transDate, duedate, amountDue, amountBalance, amountPaid, dtAdded) " &
                   "VALUES (@p0, '1', 'A/P Downpayment Invoice', @p1, '000', curdate(), curdate(), 100, 100, 0, now())", dp, vendor)
        Db.Execute("DELETE FROM outgoingpaymentl WHERE transno = 'temp_manager' AND addedbyuser = 'manager'")
        Dim b = LoggedIn()
        b.Get("Banking/outgoingPaymentListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", F("txtSearchCustomer", "Vendor " & s))
        b.PostBack("gvCustomerList", "Select$0")
        ' Each row is found by its number. RowOf takes the row of the first place bill 1 appears
        ' in the page.
        b.Click("btnApply", F(RowField("gvList", RowOf(b, "gvList", ApNo(s, 1)), "chkRow"), "on", RowField("gvList", RowOf(b, "gvList", memo), "chkRow"), "on",
                              RowField("gvList", RowOf(b, "gvList", dp), "chkRow"), "on"))
        ' The cash amount is the total due as the page shows it, so the test never computes the
        ' figure itself.
        b.Click("btnSavePaymentCash", F("cboGLAccountCash", "10100", "txtPaymentCashAmount", b.Text("txtTotalAmountDue")))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Assert.Equal(0D, Num(Db.Scalar("SELECT amountBalance FROM apcreditmemoh WHERE transNo = @p0", memo)))
        Assert.Equal(100D, Num(Db.Scalar("SELECT remainingDP FROM apdownpaymentinvoiceh WHERE transNo = @p0", dp)))

        ' The cancellation starts from the page that Post returned, without reopening the payment
        ' from the list.
        b.Click("btnCancel")
        Assert.Contains("Cancelled Successfully", Alerts(b))
        ' Every schedule of bill 1 must be back at its amount due with nothing paid.
        Assert.Equal(0L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM apinvoiceschedule WHERE transNo = @p0 AND (amountBalance <> amountDue OR amountpaid <> 0)", ApNo(s, 1))))
        Assert.Equal(550D, Num(Db.Scalar("SELECT amountBalance FROM apinvoiceh WHERE transNo = @p0", ApNo(s, 1))))
        For Each memoTable In {"apcreditmemoh", "apcreditmemoschedule"}
            Assert.Equal(200D, Num(Db.Scalar("SELECT amountBalance FROM " & memoTable & " WHERE transNo = @p0", memo)))
            Assert.Equal(0D, Num(Db.Scalar("SELECT amountPaid FROM " & memoTable & " WHERE transNo = @p0", memo)))
        Next
        Assert.Equal(1L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM apdownpaymentinvoiceschedule WHERE transNo = @p0 AND amountBalance = 100 AND amountPaid = 0", dp)))
        ' concat_ws prints each decimal column with its stored scale, so the expected string
        ' depends on those columns having six decimals.
        Assert.Equal("100.000000 0.000000 0.000000", Db.Scalar("SELECT concat_ws(' ', amountBalance, amountPaid, remainingDP) FROM apdownpaymentinvoiceh WHERE transNo = @p0", dp))

        ' a payment that applied no schedule is cancelled as well
        Dim unapplied = "FOP-" & s & "X00000"
        ' This header is written directly, with no lines and no schedules, as a payment that
        ' applied nothing.
        Db.Execute("INSERT INTO outgoingpaymenth (transNo, brcode, vendorcode, documentDate, transdate, incomingStat, status, amntdue, amntpaid, remarks) " &
                   "VALUES (@p0, '000', @p1, curdate(), curdate(), 'Posted', 'Open', 0, 100, '')", unapplied, vendor)
        b.Get("Banking/outgoingPaymentListForm.aspx")
        b.Click("btnSearch", F("txtSearch", unapplied))
        b.PostBack("gvList", "Select$0")
        b.Click("btnCancel")
        Assert.Contains("Cancelled Successfully", Alerts(b))
        ' The cancellation of this payment is checked through incomingStat, not status.
        Assert.Equal("Cancelled", Db.Scalar("SELECT incomingStat FROM outgoingpaymenth WHERE transNo = @p0", unapplied))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' Deposit, cheque cancellation
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub DepositTakesTheUndepositedCheques()
        Dim s = Suffix()
        ' Invoice 2 (100) stays open. Only invoice 1 is paid by the fixture's cheque of 400.
        Dim customer = ArFixture(s, 400, 100)
        ChequePaymentFixture(s, customer, ArNo(s, 1), 400)
        Dim b = LoggedIn()
        b.Get("Banking/DepositListForm.aspx")
        b.Click("btnNewBranch")
        ' The filter shows only this customer's undeposited cheques.
        b.Click("btnFilter", F("cboCustomer", customer))
        ' The row is found by the cheque number's own cell, so the account cell "AC"&s cannot
        ' match.
        b.Click("btnApply", F(RowField("gvList", RowOf(b, "gvList", "<td>CH" & s & "</td>"), "chkRow"), "on"))
        Assert.Equal("400.00", b.Text("txtTotalAmount"))
        ' The header is kept in a dictionary so that only the reference changes between the two
        ' posts.
        Dim header = F("txtDocumentDate", Today(), "cboBank", "FB", "txtBranch", "Main", "txtAccountNo", "001-000111-1",
                       "txtGLAccount", "10200", "txtBankReferrence", "", "txtPayer", "Cashier")
        b.Click("btnPost", header)
        Assert.Contains("Please enter Bank Referrence No.", Alerts(b))
        ' This changes the same dictionary in place, so the second post differs from the first
        ' only in the reference.
        header("txtBankReferrence") = "DS" & s
        b.Click("btnPost", header)
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(400D, Num(Db.Scalar("SELECT amount FROM deposith WHERE transNo = @p0", transNo)))
        ' The deposit line takes its account number from the payment's cheque line, not from the
        ' header's account.
        Assert.Equal("AC" & s, Db.Scalar("SELECT accountNo FROM depositl WHERE transNo = @p0", transNo))
        ' After the deposit the cheque's isDeposit is 1, which removes it from later deposit
        ' lists.
        Assert.Equal(1, Convert.ToInt32(Db.Scalar("SELECT isDeposit FROM incomingpaymentl WHERE chequeNo = @p0", "CH" & s)))

        b.Get("Banking/DepositListForm.aspx")
        Assert.Contains(">" & transNo & "<", b.Html)
    End Sub

    <Fact>
    Public Sub CancellingADepositedChequeReopensTheInvoice()
        Dim s = Suffix()
        Dim customer = ArFixture(s, 600, 100)
        ChequePaymentFixture(s, customer, ArNo(s, 1), 600)
        ' the same cheque, 700 in all, pays the second invoice too
        Db.Execute("INSERT INTO incomingpaymentschedule (transno, invTransNo, invSched, invDate, dueDate, invType, InvAmount, amountBalance, totalPayment) " &
                   "VALUES (@p0, @p1, '1', curdate(), curdate(), 'A/R Invoice', 100, 100, 100)", "FIP-" & s & "X00000", ArNo(s, 2))
        ' Invoice 2's header and schedule are marked fully paid, as the payment would have left
        ' them.
        Db.Execute("UPDATE invoiceh SET amountPaid = 100, amountBalance = 0, status = 'Closed' WHERE transNo = @p0", ArNo(s, 2))
        Db.Execute("UPDATE invoiceschedule SET amountPaid = 100, amountBalance = 0 WHERE transNo = @p0", ArNo(s, 2))
        ' The cheque now totals 700: 600 for invoice 1 and 100 for invoice 2.
        Db.Execute("UPDATE incomingpaymentl SET payamnt = 700 WHERE chequeNo = @p0", "CH" & s)
        ' A posted deposit of this cheque is written directly, with header and line under the FDE
        ' number.
        Db.Execute("INSERT INTO deposith (transNo, brcode, incomingStat, transDate, depositDate, amount, noofcheque, bankCode) VALUES (@p0, '000', 'Posted', curdate(), curdate(), 700, 1, 'FB')", "FDE-" & s & "X00000")
        Db.Execute("INSERT INTO depositl (transNo, duedate, customer, bank, branch, accountNo, chequeNo, amount, brcode, addedByUser) VALUES (@p0, curdate(), @p1, 'First Bank', 'Main', @p2, @p3, 700, '000', 'manager')",
                   "FDE-" & s & "X00000", "Customer " & s, "AC" & s, "CH" & s)
        ' isDeposit 1 marks the cheque as deposited, which the cancellation form needs in order to
        ' list it.
        Db.Execute("UPDATE incomingpaymentl SET isDeposit = 1 WHERE chequeNo = @p0", "CH" & s)

        Dim b = LoggedIn()
        b.Get("Banking/ChequeCancellationForm.aspx")
        b.Click("btnFilter", F("txtChequeNo", "CH" & s))
        Assert.Contains("<td>CH" & s & "</td>", b.Html)
        ' Selecting the cheque moves to a second page, ChequeCancellForm.aspx, which holds the
        ' cheque's details.
        b.PostBack("gvList", "Select$0")
        Assert.EndsWith("ChequeCancellForm.aspx", b.Url)
        Assert.Equal("AC" & s, b.Text("txtAccountNo"))
        Assert.Contains(ArNo(s, 1), b.Html)
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        ' the posted cancellation is stored under its number and still lists what the cheque paid
        Assert.Equal(700D, Num(Db.Scalar("SELECT amount FROM deposith WHERE transNo = @p0", b.Text("txtTransNo"))))
        Assert.Contains(ArNo(s, 2), b.Html)
        ' Both invoices paid by the cheque are reopened: invoice 1 to 600 and invoice 2 to 100,
        ' header and schedule alike.
        Assert.Equal(600D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 1))))
        Assert.Equal("Open", Db.Scalar("SELECT status FROM invoiceh WHERE transNo = @p0", ArNo(s, 1)))
        Assert.Equal(100D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 2))))
        Assert.Equal(100D, Num(Db.Scalar("SELECT amountBalance FROM invoiceschedule WHERE transNo = @p0", ArNo(s, 2))))
        ' The deposit line is marked with stat 1, and the cheque's isDeposit becomes 2.
        Assert.Equal(1, Convert.ToInt32(Db.Scalar("SELECT stat FROM depositl WHERE chequeNo = @p0", "CH" & s)))
        Assert.Equal(2, Convert.ToInt32(Db.Scalar("SELECT isDeposit FROM incomingpaymentl WHERE chequeNo = @p0", "CH" & s)))
        ' a second cancellation of the same cheque is refused and reverses nothing again
        b.Click("btnAddNew")
        ' Only branch and account are posted for the new record. The refusal must leave invoice 1
        ' at 600, not reverse it a second time.
        b.Click("btnPost", F("txtBranch", "Main", "txtAccountNo", "AC" & s))
        Assert.Contains("Cheque is already cancelled.", Alerts(b))
        Assert.Equal(600D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 1))))

        b.Get("Banking/ChequeCancellationForm.aspx")
        b.Click("btnFilter", F("txtChequeNo", "CH" & s))
        ' A cancelled cheque no longer appears in the filter results.
        Assert.DoesNotContain("<td>CH" & s & "</td>", b.Html)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' Reconciliation, collection assignment
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub CustomerReconciliationClosesThePaidInvoice()
        Dim s = Suffix()
        Dim customer = ArFixture(s, 1000, 400)
        Dim b = LoggedIn()
        b.Get("CustomerListForm.aspx")
        b.Click("btnSearch", F("txtSearch", customer))
        b.PostBack("gvList", "Select$0")
        ' Reconciliation opens from the customer's own page, and t=c in the address marks the
        ' customer side.
        b.Click("btnRecon")
        Assert.Contains("Banking/Reconciliation.aspx?t=c", b.Url)
        Assert.Contains(ArNo(s, 2), b.Html)
        Dim row = RowOf(b, "gvList", ArNo(s, 1))
        ' Modify is posted with the row ticked, and only then can the row's paid amount be posted
        ' with Reconcile.
        b.Click("btnModify", F(RowField("gvList", row, "chkRow"), "on"))
        b.Click("btnReconcile", F(RowField("gvList", row, "txtAmountPaid"), "1000"))
        Assert.Contains("Reconciliation Successful!", Alerts(b))
        ' Reconciling the full 1000 marks the invoice Paid, not Closed, and records the
        ' reconciliation as Closed.
        Assert.Equal("Paid", Db.Scalar("SELECT status FROM invoiceh WHERE transNo = @p0", ArNo(s, 1)))
        Assert.Equal(0D, Num(Db.Scalar("SELECT amountBalance FROM invoiceschedule WHERE transNo = @p0", ArNo(s, 1))))
        Assert.Equal("Closed", Db.Scalar("SELECT reconStatus FROM recontrans WHERE transno = @p0", ArNo(s, 1)))
        Assert.Equal(400D, Num(Db.Scalar("SELECT amountBalance FROM invoiceh WHERE transNo = @p0", ArNo(s, 2))))

        ' Reconciled twice in part, the invoice is listed once, at its latest balance.
        For Each paid In {"100", "50"}
            ' The row is found again on each pass, because each reconciliation returns a new page.
            row = RowOf(b, "gvList", ArNo(s, 2))
            b.Click("btnModify", F(RowField("gvList", row, "chkRow"), "on"))
            b.Click("btnReconcile", F(RowField("gvList", row, "txtAmountPaid"), paid))
        Next
        ' The invoice number must appear exactly once, so earlier reconciliations do not add rows.
        Assert.Equal(1, Regex.Matches(b.Html, ">" & ArNo(s, 2) & "<").Count)
        Assert.Contains(">250.00<", b.Html)
    End Sub

    <Fact>
    Public Sub VendorReconciliationLeavesAPartlyPaidBillOpen()
        Dim s = Suffix()
        Dim vendor = ApFixture(s, 500, 200)
        Dim b = LoggedIn()
        b.Get("Maintenance/VendorListForm.aspx")
        b.Click("btnSearch", F("txtSearch", vendor))
        b.PostBack("gvList", "Select$0")
        b.Click("btnRecon")
        ' The vendor side is opened with t=v.
        Assert.Contains("Banking/Reconciliation.aspx?t=v", b.Url)
        Dim row = RowOf(b, "gvList", ApNo(s, 1))
        b.Click("btnModify", F(RowField("gvList", row, "chkRow"), "on"))
        b.Click("btnReconcile", F(RowField("gvList", row, "txtAmountPaid"), "150"))
        Dim bill = Db.Table("SELECT amountBalance, amountpaid, status FROM apinvoiceh WHERE transNo = @p0", ApNo(s, 1))
        ' A partial payment of 150 on 500 leaves 350 open. The bill keeps the Open status.
        Assert.Equal(350D, Num(bill.Rows(0)("amountBalance")))
        Assert.Equal(150D, Num(bill.Rows(0)("amountpaid")))
        Assert.Equal("Open", bill.Rows(0)("status"))

        row = RowOf(b, "gvList", ApNo(s, 1))
        b.Click("btnModify", F(RowField("gvList", row, "chkRow"), "on"))
        ' A second partial payment of 100 leaves 350 - 100 = 250, shown on one row.
        b.Click("btnReconcile", F(RowField("gvList", row, "txtAmountPaid"), "100"))
        Assert.Equal(1, Regex.Matches(b.Html, ">" & ApNo(s, 1) & "<").Count)
        Assert.Contains(">250.00<", b.Html)
    End Sub

    <Fact>
    Public Sub CollectionAssignmentIsAddedEditedAndDeleted()
        Dim s = Suffix()
        Dim customer = ArFixture(s, 100, 100)
        Dim b = LoggedIn()
        b.Get("Banking/CollectionAssignmentForm.aspx")
        b.Click("btnSearchCustomer", F("txtSearchCustomer", "Customer " & s))
        b.PostBack("gvCustomerList", "Select$0")
        Assert.Equal(customer, b.Text("txtCode"))
        ' Status 0 is refused as if no status were chosen.
        b.Click("btnSave", F("txtAddress", "Main St", "txtAssignedDate", "01/15/2025", "cboUsers", "manager", "cboStatus", "0"))
        Assert.Contains("Please enter status", Alerts(b))
        ' Status 1 is accepted, and the row is stored under the customer with manager as the
        ' assigned user.
        b.Click("btnSave", F("txtAddress", "Main St", "txtAssignedDate", "01/15/2025", "cboUsers", "manager", "cboStatus", "1"))
        Assert.Contains("Record Successfully Updated!", Alerts(b))
        Assert.Equal("manager", Db.Scalar("SELECT usercd FROM collectassignment WHERE customercode = @p0", customer))
        ' Edit and Save right after adding update the new row
        b.Click("btnEdit")
        ' Edit and Save right after adding must change the row just added, not add a second one.
        b.Click("btnSave", F("txtAddress", "First St"))
        ' group_concat joins the address of every row for the customer, so the single value "First
        ' St" shows that only one row exists.
        Assert.Equal("First St", Db.Scalar("SELECT group_concat(customerAddress) FROM collectassignment WHERE customercode = @p0", customer))

        ' The search and select reload the row from the list, and the saved address must be shown.
        b.Click("btnSearch", F("txtSearch", customer))
        b.PostBack("gvList", "Select$0")
        Assert.Equal("First St", b.Text("txtAddress"))
        b.Click("btnEdit")
        b.Click("btnSave", F("txtAddress", "Second St"))
        Assert.Equal("Second St", Db.Scalar("SELECT customerAddress FROM collectassignment WHERE customercode = @p0", customer))

        b.Click("btnSearch", F("txtSearch", customer))
        b.PostBack("gvList", "Select$0")
        ' Delete removes the row outright, so no assignment is left for the customer.
        b.Click("btnDelete")
        Assert.Equal(0L, Convert.ToInt64(Db.Scalar("SELECT count(*) FROM collectassignment WHERE customercode = @p0", customer)))
    End Sub

End Class
