Imports System.Collections.Generic
Imports Xunit

''' <summary>The common parts: login, menu, logout, password change, home page data and messages.</summary>
Public Class StartTests

    ''' <summary>A user of the head office with the given role and password, made as UserForm stores one.</summary>
    Friend Shared Function NewUser(roleID As Integer, password As String) As String
        ' The code is "t" plus eight hex characters from a new GUID, so each call gets a fresh
        ' user and tests never clash over the users table.
        Dim code = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The user belongs to branch '000', is active and not an admin, and has its password
        ' stored through the database's aes_encrypt rather than as plain text, so the login page
        ' must decrypt it the same way.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd) " &
                   "values (@p0, @p1, '000', '', @p2, 0, 0, aes_encrypt(@p3, 'YOUR_ENCRYPTION_KEY'))", code, "Test " & code, roleID, password)
        Return code
    End Function

    <Fact>
    Public Sub ManagerLogsInAndAWrongPasswordIsRefused()
        Dim b As New Browser
        b.Login("manager", "wrong1")
        Assert.Contains("LoginForm.aspx", b.Url)
        Assert.Contains("Invalid username or password", b.Text("LblNote"))

        ' The same browser retries after the refusal, so a failed attempt must not block the next
        ' correct login.
        b.Login("manager", "manager")
        Assert.Contains("default.aspx", b.Url, StringComparison.OrdinalIgnoreCase)
        Assert.Equal("Manager", b.Text("lblName"), ignoreCase:=True)
    End Sub

    <Fact>
    Public Sub TheMenuListsThePagesOfTheUsersRoleAndNoOthers()
        Dim manager As New Browser
        manager.Login("manager", "manager")
        ' The manager must see every active menu link under /QPortal/, each rendered as an exact
        ' href attribute.
        For Each row As DataRow In Db.Table("select url from menu where isactive = 1 and url like '/QPortal/%'").Rows
            Assert.Contains("href=""" & row("url") & """", manager.Html)
        Next

        Db.Execute("insert into roles (roleName, isActive) values ('Sales clerk', 1)")
        ' The highest roleID is taken to be the role just inserted.
        Dim role = CInt(Db.Scalar("select max(roleID) from roles"))
        ' This single access row is all the new role has, so the clerk's menu must show that
        ' module's page and group heading but not a sibling page in the same group or the
        ' Purchasing group.
        Db.Execute("insert into roleaccess (roleID, moduleID, accessType, isActive) values (@p0, 34, 'FullAccess', 1)", role)
        Dim clerk As New Browser
        clerk.Login(NewUser(role, "pass1"), "pass1")
        Assert.Contains("href=""/QPortal/Sales/SalesOrderListForm.aspx""", clerk.Html)
        Assert.Contains(">Sales<", clerk.Html)
        Assert.DoesNotContain("SalesQuotationListForm.aspx", clerk.Html)
        Assert.DoesNotContain(">Purchasing<", clerk.Html)
    End Sub

    <Fact>
    Public Sub PagesShowTheirOwnTitles()
        Dim b As New Browser
        b.Login("manager", "manager")
        For Each p In {"Sales/SalesOpportunityListForm.aspx|Sales Opportunity List", "Service/EquipmentCardListForm.aspx|Equipment Card List",
                       "Financials/JournalEntryForm.aspx|Journal Entry Details", "Maintenance/MessagesListForm.aspx|Message List"}
            ' Each entry is "path|title": the part before the pipe is fetched and the part after
            ' must equal the page's module label.
            b.Get(p.Split("|"c)(0))
            Assert.Equal(p.Split("|"c)(1), b.Text("lblModule"))
        Next
    End Sub

    <Fact>
    Public Sub LogoutEndsTheSession()
        Dim b As New Browser
        b.Login("manager", "manager")
        b.Click("LogoutLink")
        Assert.Contains("LoginForm.aspx", b.Url)
        ' A protected page sending the browser back to the login form proves the session itself
        ' ended, not just that the logout link navigated away.
        b.Get("ChangePasswordForm.aspx")
        Assert.Contains("LoginForm.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub ChangedPasswordIsTheOneThatLogsIn()
        Dim user = NewUser(1, "old1")
        Dim b As New Browser
        b.Login(user, "old1")
        b.Get("ChangePasswordForm.aspx")
        ' The confirmation differs by one character, so the form must refuse the change before the
        ' character check runs.
        b.Click("btnSave", Fields("TxtNewPassword", "new2", "TxtRePassword", "new3"))
        Assert.Contains("Password did not match", b.Text("LblNote"))
        ' the login takes letters, digits and $ only, so a password with other characters could never log in
        b.Click("btnSave", Fields("TxtNewPassword", "new-2", "TxtRePassword", "new-2"))
        Assert.Contains("Password can only accept Alpha and Numeric values.", b.Text("LblNote"))
        b.Click("btnSave", Fields("TxtNewPassword", "new2", "TxtRePassword", "new2"))
        Assert.Contains("default.aspx", b.Url, StringComparison.OrdinalIgnoreCase)

        ' A new browser has no session, so only the stored password decides which login succeeds.
        Dim again As New Browser
        again.Login(user, "old1")
        Assert.Contains("LoginForm.aspx", again.Url)
        again.Login(user, "new2")
        Assert.Contains("default.aspx", again.Url, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub HomePageChartsGetTodaysDocumentsFromWebService1()
        Dim so = "SO-T" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Db.Execute("insert into salesorderh (transNo, transdate, status) values (@p0, curdate(), 'Open')", so)
        ' The expected total counts every order dated today, not only the one just inserted.
        Dim expected = CInt(Db.Scalar("select count(*) from salesorderh where transdate = curdate()"))
        Dim b As New Browser
        b.Login("manager", "manager")
        ' The service returns a JSON string that itself holds JSON, so the pattern below matches
        ' backslash-escaped quotes.
        Dim json = b.Json("WebService1.asmx/PrepareSales", "{""dbname"":""beldetix""}")
        Assert.Matches("\\""Total\\"":" & expected & ",\\""ClosedSA\\"":\d+,\\""OpenSA\\"":\d+,\\""dte\\"":0,\\""doctype\\"":\\""SO\\""", json)
    End Sub

    <Fact>
    Public Sub AMessageShowsInTheMasterAndTheListAndOpens()
        Dim user = NewUser(1, "msg1")
        Dim subject = "Hello " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Db.Execute("insert into alertnotification (subject, UserText, fromUsercd, toUsercd, dtAdded, isOpened, IsActive) " &
                   "values (@p0, 'Please check the stock.', 'manager', @p1, now(), 0, 1)", subject, user)
        ' The highest code is taken as this message's id.
        Dim code = CInt(Db.Scalar("select max(code) from alertnotification"))
        Dim b As New Browser
        b.Login(user, "msg1")
        ' The user was created just above, so this message is the only one counted in the master
        ' page badge.
        Assert.Equal("1", b.Text("lblNoOfMessage"))
        Assert.Contains(subject, b.Html)
        Assert.Contains("LoadMessage(""" & code & """)", b.Html)

        b.Get("Maintenance/MessagesListForm.aspx")
        Assert.Contains(subject, b.Html)

        ' Posting the message code with the show button loads its body and, as checked next, sets
        ' isOpened to 1 in the database.
        b.Click("btnShowMessage", Fields("txtAlertCode", code.ToString()))
        Assert.Contains("Please check the stock.", b.Text("txtMessage"))
        Assert.Equal(1, CInt(Db.Scalar("select isOpened from alertnotification where code = @p0", code)))
    End Sub
End Class
