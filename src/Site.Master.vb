Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions



''' <summary>
''' Master page behind every content page. For a signed-in user it builds the role-filtered
''' navigation menu, the company caption and the alert dropdown. It also serves three popups: alert
''' detail, approval decision and GL account search. Their buttons post back to the handlers below.
''' </summary>
Public Class Site
    Inherits System.Web.UI.MasterPage
    ''' <summary>
    ''' Used only by btnDecision_Click to send messages and stage notifications. A return value of 0
    ''' is the condition for writing the document's approvalStat.
    ''' </summary>
    Private QUserAccess As New QCore.QAccess.UserAccess()


    ''' <summary>
    ''' Sets the user code, user name and branch keys to empty strings rather than removing them.
    ''' Page_Load treats a blank usercd as signed out. Other keys such as U_roleID and dbName keep
    ''' their values.
    ''' </summary>
    Protected Sub LogoutLink_Click(sender As Object, e As EventArgs) Handles LogoutLink.Click

        Session("usercd") = ""
        Session("usernm") = ""
        Session("brnme") = ""

        Response.Redirect("~/LoginForm.aspx")
    End Sub

    ''' <summary>
    ''' Only navigates away. Nothing in the session is changed here.
    ''' </summary>
    Protected Sub ChangePasswordLink_Click(sender As Object, e As EventArgs) Handles ChangePasswordLink.Click
        Response.Redirect("~/ChangePasswordForm.aspx")
    End Sub
    ''' <summary>
    ''' Calls the base implementation, which raises the Load event. Page_Load therefore still runs
    ''' through its Handles Me.Load clause.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

    End Sub

    ''' <summary>
    ''' The menu, company name, message list and keep-alive frame are built only on the first GET.
    ''' Postbacks skip that block. Header binding and the loader script run on every request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim dt As DataTable

        If Not Page.IsPostBack Then
            ' A missing session key comes back as Nothing, and Trim turns it into "". So both an
            ' absent and a blank user code fall to the guest branch, which shows only a fixed
            ' caption.
            If Trim(Session("usercd")) <> "" Then
                dt = GetData()
                PopulateMenu(dt)

                lblCompanyName.Text = GetCompany()
                GetMessages()

                ' The master markup must contain a control named divBlankLine. FindControl returns
                ' Nothing otherwise, and setting Visible on it would throw.
                Me.Page.Master.FindControl("divBlankLine").Visible = False
            Else
                lblCompanyName.Text = "Q-Portal"
            End If

            ' The keep-alive iframe source is resolved from the application root, so it points to
            ' the same page whichever folder the content page is in.
            KeepAliveFrame.Attributes.Add("src", Me.ResolveUrl("~/KeepSessionAlive.aspx"))
        End If

        ' Evaluates data-binding expressions in the head element on every request, postbacks
        ' included.
        Page.Header.DataBind()

        ' Registered on every request so the client-side loading indicator is hidden after each
        ' full load or postback.
        ScriptManager.RegisterClientScriptBlock(Me.Page,
                                                GetType(System.Web.UI.Page),
                                                "Loader",
                                                "HideLoader();",
                                                True)

    End Sub

    ''' <summary>
    ''' Returns the active menu rows this role may reach, plus every ancestor needed to show them in
    ''' the tree. It first builds a comma-separated ID list, seeded with "1" so menu 1 is always
    ''' included. The list then feeds an IN clause.
    ''' </summary>
    Private Function GetData() As DataTable
        Dim oBase As New BasePage
        Dim odt As New DataTable
        Dim strSQL As String = ""
        Dim strMenuID As String = "1"
        Dim intModuleID As Integer = 0
        Dim intParentMenuID As Integer = 0


        ' Collects every module the session role can open with full or read-only access, together
        ' with that module's parent menu.
        strSQL = "Select r.moduleID,        m.parentMenuID From roleaccess r Left Join Menu m on r.moduleID = m.menuID Where (r.accessType='FullAccess' or r.accessType='ReadOnly')          and r.roleID = '" & Session("U_roleID") & "'    "
        odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

        ' For each module, its ID is appended and its parent chain is climbed until the top level
        ' (parent 0) is reached. The module ID can appear twice in the list; the IN clause ignores
        ' duplicates.
        For Each odr In odt.Rows
            intModuleID = odr("moduleID")
            intParentMenuID = odr("parentMenuID")
            strMenuID = strMenuID & "," & intModuleID

            ' Example: module 25 has parent 10, and 10 has parent 0. The list goes from "1,25" to
            ' "1,25,10" and the loop ends. A later module 26 under parent 10 finds ",10," already
            ' listed and stops at once, with no further query.
            While intParentMenuID <> 0
                ' Both sides are wrapped in commas so that ID 1 does not match inside 10 or 21.
                ' Only whole entries count as already listed.
                If ("," & strMenuID & ",").Contains("," & intParentMenuID & ",") Then Exit While
                Dim odtPMenu As New DataTable
                strSQL = "Select menuID, parentMenuID From menu Where menuID = '" & intParentMenuID & "' "
                odtPMenu = oBase.GetSQLQuery(strSQL, Session("dbName"))
                ' Reset before reading the parent row. If menu has no row for that ID, the loop
                ' ends instead of repeating the same lookup forever.
                intParentMenuID = 0

                For Each oPMenu In odtPMenu.Rows
                    intModuleID = oPMenu("menuID")
                    intParentMenuID = oPMenu("parentMenuID")
                    strMenuID = strMenuID & "," & intModuleID
                Next

            End While
        Next

        'Get menu
        strSQL = "SELECT   `ParentMenuId`,          `MenuId`,           `Title`,          `Description`,          `Url`,ifnull(`CssFont`,'') as CssFont " & _
                        " FROM Menu " & _
                        " where isactive=1     and menuID in (" & strMenuID & ") Order by parentMenuID, OrderNo "
        ' Orders by parent and then OrderNo. PopulateMenu depends on that order for sibling order,
        ' and on the ParentMenuId, MenuId, Title, Url and CssFont columns.
        odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

        Return odt
    End Function

    ''' <summary>
    ''' Returns the first company row's name. A NULL name is replaced in SQL by a fixed caption. An
    ''' empty company table yields "".
    ''' </summary>
    Private Function GetCompany() As String
        Dim oBase As New BasePage
        Dim odt As New DataTable
        Dim strSQL As String
        Dim strCompany As String = ""

        strSQL = "SELECT ifnull(name,'No Company Name') as name FROM company "
        strCompany = ""
        odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first row is read. Any extra rows in company are ignored.
        For Each odr In odt.Rows
            strCompany = odr("name")
            Exit For
        Next

        GetCompany = strCompany
    End Function
    ''' <summary>
    ''' Sets the unread badge and rebuilds the alert dropdown from the database. It runs from
    ''' Page_Load and again from btnShowMessage_Click after an alert is marked opened, so the badge
    ''' and bold senders match the new state.
    ''' </summary>
    Public Sub GetMessages()
        Dim oBase As New BasePage
        Dim odt As New DataTable
        Dim strSQL As String = ""

        strSQL = "SELECT count(code) as unread FROM alertnotification Where isOpened=0      and toUsercd = '" & Replace(Session("usercd"), "'", "") & "' "
        odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

        ' A COUNT query returns one row, so the else branch normally runs. A count of 0 shows an
        ' empty badge rather than "0".
        If odt.Rows.Count = 0 Then
            lblNoOfMessage.Text = ""
        Else
            For Each odr In odt.Rows
                If odr("unread") = 0 Then
                    lblNoOfMessage.Text = ""
                Else
                    lblNoOfMessage.Text = odr("unread")
                End If
            Next
        End If


        strSQL = ""
        ' Cleared first so that a second call in the same request replaces the list items instead
        ' of appending a second copy.
        ulMessage.Controls.Clear()

        strSQL = "<li>           <h6 class='dropdown-header'>Messages:</h6>  </li>"
        ulMessage.Controls.Add(New LiteralControl(strSQL))

        ' Lists the user's alerts that either have no approval attached (NULL or 0 wddcode) or
        ' whose approval is still 'P'. Newest alert code comes first. Alerts for decided approvals
        ' drop out of the list.
        strSQL = "SELECT a.code,         a.subject as subject,        a.dtAdded,        a.fromUsercd,        ifnull(a.transNo,'') as transNo,        a.isOpened,        a.UserText FROM alertnotification a Left Join appstatus s on a.wddcode = s.wddcode Where a.toUsercd = '" & Replace(Session("usercd"), "'", "") & "'    and (ifnull(a.wddcode,0) = 0 or (ifnull(a.wddcode,0) <> 0 and s.`status` = 'P') ) Order by a.Code desc "
        odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

        ' The "View all messages" link is added both before and after the items, so it shows at
        ' the top and the bottom of the dropdown.
        strSQL = "<li style='padding-6'>     <a class='dropdown-header' href='/QPortal/Maintenance/MessagesListForm.aspx'>              View all messages     </a></li>"
        ulMessage.Controls.Add(New LiteralControl(strSQL))

        For Each odr In odt.Rows
            ' These four subjects use a layout with the subject and UserText first, then the
            ' sender and time. Every other subject shows the sender and time first, then the
            ' subject, with no UserText.
            If odr("subject") = "SO Tagging" Or odr("subject") = "AR Invoice" Or odr("subject") = "AR Reserve Invoice" Or odr("subject") = "Service Call" Then
                ' A subject under 50 characters is shown whole. Otherwise its first 47 characters
                ' plus "..." are shown, so a 60-character subject becomes 50. The length is
                ' measured before apostrophes are removed. An alert added on the same calendar day
                ' shows its time (HH:mm:ss), an older one its date. A non-blank transNo is
                ' appended after a hyphen. An unopened alert (isOpened "0") shows its sender in
                ' bold.
                strSQL = "<li style='padding-6'>        <a class='dropdown-item noloader' href='#' onclick='LoadMessage(""" & odr("code") & """); return false;'>  " & _
                         "         <div class='dropdown-message small'>" & Server.HtmlEncode(IIf(Len(odr("subject")) < 50, Replace(odr("subject"), "'", ""), Mid(Replace(odr("subject"), "'", ""), 1, 47) & "...").ToString()) & " - " & Server.HtmlEncode(odr("UserText").ToString()) & "</div> " & _
                         "         " & IIf(odr("isOpened") = "0", "<strong>" & Replace(odr("fromUsercd"), "'", "") & "</strong>", Replace(odr("fromUsercd"), "'", "")) & "  " & _
                         "         <span class='small float-right text-muted'>" & IIf(DateDiff(DateInterval.Day, Now(), CDate(odr("dtAdded"))) = 0, Format(CDate(odr("dtAdded")), "HH:mm:ss"), Format(CDate(odr("dtAdded")), "dd MMM yyyy, ddd")) & IIf(Trim(odr("transNo")) = "", "", "-" & odr("transNo")) & "</span> " & _
                         "       </a> " & _
                         "       <div class='dropdown-divider'></div>  " & _
                         "     </li> "
            Else
                ' Same truncation, date and bold-sender rules as the branch above. Only the order
                ' differs, and UserText is left out. The alert code is passed to the client-side
                ' LoadMessage.
                strSQL = "<li style='padding-6'>        <a class='dropdown-item noloader' href='#' onclick='LoadMessage(""" & odr("code") & """); return false;'>  " & _
                         "         " & IIf(odr("isOpened") = "0", "<strong>" & Replace(odr("fromUsercd"), "'", "") & "</strong>", Replace(odr("fromUsercd"), "'", "")) & "  " & _
                         "         <span class='small float-right text-muted'>" & IIf(DateDiff(DateInterval.Day, Now(), CDate(odr("dtAdded"))) = 0, Format(CDate(odr("dtAdded")), "HH:mm:ss"), Format(CDate(odr("dtAdded")), "dd MMM yyyy, ddd")) & IIf(Trim(odr("transNo")) = "", "", "-" & odr("transNo")) & "</span> " & _
                         "         <div class='dropdown-message small'>" & Server.HtmlEncode(IIf(Len(odr("subject")) < 50, Replace(odr("subject"), "'", ""), Mid(Replace(odr("subject"), "'", ""), 1, 47) & "...").ToString()) & "</div> " & _
                         "       </a> " & _
                         "       <div class='dropdown-divider'></div>  " & _
                         "     </li> "

            End If

            ' Each item is raw HTML in a LiteralControl. Only the subject and UserText pass
            ' through HtmlEncode; the sender has only its apostrophes removed.
            ulMessage.Controls.Add(New LiteralControl(strSQL))
        Next

        strSQL = "<li style='padding-6'>     <a class='dropdown-header' href='/QPortal/Maintenance/MessagesListForm.aspx'>              View all messages     </a></li>"
        ulMessage.Controls.Add(New LiteralControl(strSQL))
    End Sub


    ''' <summary>
    ''' Root items come from rows with ParentMenuId 0. Each root is followed by its subtree through
    ''' AddChildItems. Rows whose parent is not in the table are never shown.
    ''' </summary>
    Private Sub PopulateMenu(dt As DataTable)
        Dim dv As New DataView(dt)
        ' Only the last path segment of the request is kept, e.g. "OrderListForm.aspx". Root URLs
        ' are compared against it.
        Dim FileName As String = System.IO.Path.GetFileName(Request.Url.AbsolutePath)

        dv.RowFilter = "ParentMenuId=0"


        For Each row As DataRowView In dv

            Dim topItem As New MenuItem()

            topItem.Value = row("MenuId").ToString()
            ' CssFont is prepended to the title as part of the item text. Child items get only the
            ' plain title.
            topItem.Text = row("CssFont").ToString() & row("Title").ToString()
            topItem.NavigateUrl = row("Url").ToString()
            ' A root item is marked selected when its Url ends with the current file name,
            ' ignoring case. Child items are never marked.
            topItem.Selected = row("Url").ToString().EndsWith(FileName, StringComparison.CurrentCultureIgnoreCase)

            Menu1.Items.Add(topItem)
            AddChildItems(dt, topItem)
        Next
    End Sub

    ''' <summary>
    ''' Recursively attaches every row whose ParentMenuId equals the parent item's Value, which
    ''' holds the numeric MenuId. The tree is as deep as the parent chains in the table.
    ''' </summary>
    Private Sub AddChildItems(table As DataTable, parentItem As MenuItem)
        Dim dv As New DataView(table)
        dv.RowFilter = "ParentMenuId=" & parentItem.Value

        For Each row As DataRowView In dv
            Dim childItem As New MenuItem With {.Value = row("MenuId").ToString(), .Text = row("Title").ToString(), .NavigateUrl = row("Url").ToString()}

            parentItem.ChildItems.Add(childItem)
            AddChildItems(table, childItem)
        Next
    End Sub

    ''' <summary>
    ''' Opens one alert in the message popup. The alert code arrives through txtAlertCode. The
    ''' handler fills the header, sender, body and any approval or document link, marks the alert
    ''' opened, refreshes the dropdown and shows the popup.
    ''' </summary>
    Protected Sub btnShowMessage_Click(sender As Object, e As EventArgs) Handles btnShowMessage.Click
        Dim oBase As New BasePage
        Dim odt As New DataTable
        Dim strSQL As String = ""
        Dim wddCode As String = "0"
        Dim transNo As String = ""
        Dim moduleID As String = ""

        ' Resets the popup to its defaults first. If no row matches the code, the popup shows the
        ' header "Message" with empty sender and body.
        hHeaderlMessage.InnerText = "Message"
        hSender.InnerText = ""
        txtMessage.Text = ""

        If Trim(txtAlertCode.Text) <> "" Then
            Dim strAlertCode As String = MySqlHelper.EscapeString(Trim(txtAlertCode.Text))

            ' Only an alert addressed to the session user can match. A code belonging to another
            ' user returns no row, and nothing is shown or marked.
            strSQL = "SELECT code,         subject,        dtAdded,        userText,        fromUsercd,        ifNull(wddCode,0) as wddCode,        ifNull(transNo,'') as transNo,        ifNull(fromModuleID,'') as moduleID " & _
                     "FROM alertnotification " & _
                     "Where code='" & strAlertCode & "' " & _
                     "     and toUsercd = '" & Replace(Session("usercd"), "'", "") & "' " & _
                     "Order by dtadded desc "
            odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

            For Each odr In odt.Rows
                hHeaderlMessage.InnerText = odr("subject").ToString()
                hSender.InnerHtml = "<strong>From:</strong> " & Server.HtmlEncode(odr("fromusercd").ToString()) & "<br /><strong>Date:</strong> " & Format(CDate(odr("dtAdded")), "dd MMM yyyy, ddd | hh:mm tt")
                txtMessage.Text = odr("userText")
                ' wddCode is coalesced to 0 in SQL, so the comparison against "0" tells whether
                ' the alert belongs to an approval request.
                If odr("wddCode") <> "0" Then
                    wddCode = odr("wddcode")
                End If
                transNo = odr("transNo")
                moduleID = odr("moduleID")
            Next

            hAttachedForApproval.Style("display") = "none"
            hAttachedForApproval.InnerHtml = ""

            ' When an approval is attached, it shows a link that opens the approval popup.
            ' Otherwise, when both transNo and a module are known, it links to the document
            ' itself. With neither, the attachment area stays hidden.
            If Trim(wddCode) <> "0" Then
                strSQL = "SELECT concat(m.title,' based on draft no.')  as subject,         status,        ifnull(m.tableHeader,'') as tableHeader,        objType,        transNo,        wddCode " & _
                         "FROM appstatus a " & _
                         "Left Join Menu m on a.objType=m.menuID " & _
                         "Where wddCode='" & wddCode & "' " & _
                         "Order by a.dtadded desc "
                odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

                For Each odr In odt.Rows
                    ' If several appstatus rows share the code, each pass overwrites the HTML. The
                    ' last row read, which is the oldest, is the one shown.
                    hAttachedForApproval.Style("display") = "run-in"
                    hAttachedForApproval.InnerHtml = "Request for Document Approval <br /> " & odr("subject") & " " & _
                                                     "<a href='#' ID='lblDoc' runat='server' onclick='LoadForApproval(""" & odr("tableHeader") & """, """ & odr("wddCode") & """);return false;'>" & odr("transNo") & "</a>"
                Next
            Else
                ' Both values must be non-empty. An alert with a transNo but no source module gets
                ' no document link.
                If transNo <> "" And moduleID <> "" Then
                    strSQL = "SELECT ifnull(m.url,'') as mUrl,        ifnull(m.title,'') as mTitle " & _
                             "FROM Menu m  " & _
                             "Where m.menuID = '" & moduleID & "' "
                    odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

                    For Each odr In odt.Rows
                        hAttachedForApproval.Style("display") = "run-in"
                        ' For these four module titles, the handler stores callID and marks stat
                        ' "Closed" in the session. Every other module gets stat "Draft". In both
                        ' cases the link URL is the module's list URL with "ListForm.aspx"
                        ' replaced by "Form.aspx" plus "?id=" and the number. For example,
                        ' ".../SOListForm.aspx" becomes ".../SOForm.aspx?id=123".
                        If odr("mTitle") = "Sales Order Tagging" Or odr("mTitle") = "A/R Invoice" Or odr("mTitle") = "A/R Reserve Invoice" Or odr("mTitle") = "Service Call" Then
                            Session("callID") = transNo
                            Session("stat") = "Closed"
                            hAttachedForApproval.Style("disdplay") = "run-in"

                            hAttachedForApproval.InnerHtml = odr("mTitle") & " Draft No. " & _
                                                             "<a href='#' ID='lblDoc' runat='server' onclick='HideApproval();LoadGotoDocument(""" & Replace(odr("mUrl"), "ListForm.aspx", "Form.aspx") & "?id=" & transNo & """, """ & transNo & """);return false;'>" & transNo & "</a>"
                        Else
                            Session("stat") = "Draft"
                            hAttachedForApproval.Style("disp  lay") = "run-in"

                            hAttachedForApproval.InnerHtml = odr("mTitle") & " Draft No. " & _
                                                             "<a href='#' ID='lblDoc' runat='server' onclick='HideApproval();LoadGotoDocument(""" & Replace(odr("mUrl"), "ListForm.aspx", "Form.aspx") & "?id=" & transNo & """, """ & transNo & """);return false;'>" & transNo & "</a>"
                        End If
                    Next
                End If
            End If

            ' The alert is marked opened only after its details are read, and GetMessages runs
            ' after that. The badge count and bold sender therefore already reflect this alert.
            strSQL = "Update alertnotification set    isOpened = 1,    dtOpened = now() Where code='" & strAlertCode & "'      and toUsercd = '" & Replace(Session("usercd"), "'", "") & "' "
            oBase.RunSQL(strSQL, Session("dbName"))

            GetMessages()

            ' A startup script, so ShowMessage runs after the page's controls exist on the client.
            ScriptManager.RegisterStartupScript(Me.Page,
                                                GetType(System.Web.UI.Page),
                                                "Popup",
                                                "ShowMessage();",
                                                True)
        End If

    End Sub

    ''' <summary>
    ''' The first value of strSQL for the approval code in txtWddCode (@wdd) and the logged-in user (@user), or "".
    ''' </summary>
    Private Function GetApprovalValue(ByVal strSQL As String) As String
        ' Both values go in as MySqlParameters rather than being concatenated. Convert.ToString
        ' turns a missing row (Nothing) or a NULL result (DBNull) into "".
        Return Convert.ToString(MySqlHelper.ExecuteScalar(New QCore.QCommon().MySQLConnectionString(Session("dbName")), strSQL,
                                                          New MySqlParameter("@wdd", txtWddCode.Text),
                                                          New MySqlParameter("@user", Convert.ToString(Session("usercd")))))
    End Function

    ''' <summary>
    ''' The header table of the approval's module, taken from the approval itself, not from the page.
    ''' </summary>
    Private Function GetApprovalTable() As String
        ' Removes every character that is not a letter, digit, underscore or dot, because the name
        ' is placed directly into FROM and JOIN clauses as a table identifier. For example,
        ' "ord-hdr x" becomes "ordhdrx".
        Return Regex.Replace(GetApprovalValue("SELECT ifnull(m.tableHeader,'') FROM appstatus a Left Join Menu m on a.objType=m.menuID Where a.wddCode=@wdd"), "[^\w.]", "")
    End Function

    ''' <summary>
    ''' Fills the approval popup for the request code in txtWddCode. The decision controls and
    ''' buttons stay editable only while the document's approvalStat is Pending and this approver's
    ''' row is still 'P'.
    ''' </summary>
    Protected Sub btnShowApproval_Click(sender As Object, e As EventArgs) Handles btnShowApproval.Click
        Dim oBase As New BasePage
        Dim odt As New DataTable
        Dim strSQL As String = ""
        Dim strWddCode As String = MySqlHelper.EscapeString(txtWddCode.Text)
        ' The table is read before the blank check. An empty code simply matches no appstatus row.
        Dim strTable As String = GetApprovalTable()


        txtRequestor.Text = ""
        txtDocument.Text = ""
        txtDocStatus.Text = ""
        txtDocTransNo.Text = ""

        If Trim(txtWddCode.Text) <> "" Then
            ' approvalStat values 1 to 4 are mapped to text in SQL. A document without a matching
            ' draftNo in the header table gets "".
            strSQL = "SELECT ifnull(m.title,'') as title, " & _
                           "        ifnull(u.usernm,'') as requestor, " & _
                           "        a.status,        ifnull(a.comment,'') as comment,        a.objType, " & _
                           "       a.transNo,        a.wddCode,        ifnull(m.url,'') as mUrl, " & _
                           "       ifnull((Case d.approvalStat " & _
                           "                When 1 then 'Pending' " & _
                           "                When 2 then 'Approved' " & _
                           "                when 3 then 'Rejected' when 4 then 'For Edit' " & _
                           "                End),'') as docApprovalStat " & _
                           "FROM appstatus a " & _
                           "Left Join Menu m on a.objType=m.menuID " & _
                           "Left Join users u on a.fromuserID=u.userID " & _
                           "Left Join " & strTable & " d on d.draftNo=a.transNo " & _
                           "Where a.wddCode='" & strWddCode & "' " & _
                           "Order by a.dtadded desc "
            odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

            ' With several rows, the last one read (the oldest by dtadded) sets the fields.
            For Each odr In odt.Rows
                txtRequestor.Text = odr("requestor")
                txtDocument.Text = odr("title")

                txtDocStatus.Text = odr("docApprovalStat")
                txtDocTransNo.Text = odr("transNo")

                ' Assumes the stored status is one of the dropdown's values.
                cboDecision.SelectedValue = odr("status")
                txtApprovalRemarks.Text = odr("comment")
                divDocLink.InnerHtml = "<a href='#' ID='lblDoc' runat='server' onclick='HideApproval();LoadGotoDocument(""" & Replace(odr("mUrl"), "ListForm.aspx", "Form.aspx") & "?id=" & odr("transNo") & """, """ & odr("transNo") & """);return false;'>View Document</a>"

                ' Example: "Approved" locks the controls whatever the row status. "Pending" with
                ' status 'A' also locks them. Only "Pending" with status 'P' leaves the decision
                ' open.
                If odr("docApprovalStat") <> "Pending" Then
                    cboDecision.Enabled = False
                    txtApprovalRemarks.Enabled = False

                    btnShowApproval.Visible = False
                    btnDecision.Visible = False
                Else
                    If odr("status") <> "P" Then
                        cboDecision.Enabled = False
                        txtApprovalRemarks.Enabled = False

                        btnShowApproval.Visible = False
                        btnDecision.Visible = False
                    Else
                        cboDecision.Enabled = True
                        txtApprovalRemarks.Enabled = True

                        btnShowApproval.Visible = True
                        btnDecision.Visible = True
                    End If
                End If
            Next

            ' Closes the message popup before the approval popup opens, so only one is visible.
            ScriptManager.RegisterStartupScript(Me.Page,
                                                GetType(System.Web.UI.Page),
                                                "Popup",
                                                "HideMessage();ShowApproval();",
                                                True)
        End If
    End Sub

    ''' <summary>
    ''' Saves the user's decision on one approval request, then decides whether the request can move
    ''' on. It recounts approvals and rejections at the current step against the step's thresholds.
    ''' It then notifies the next stage, or tells the requestor the final result and writes
    ''' approvalStat on the document header.
    ''' </summary>
    Protected Sub btnDecision_Click(sender As Object, e As EventArgs) Handles btnDecision.Click
        Dim oBase As New BasePage
        Dim odt As New DataTable
        Dim strSQL As String = ""
        Dim strWddCode As String = MySqlHelper.EscapeString(txtWddCode.Text)
        Dim strTable As String = GetApprovalTable()

        If Trim(txtWddCode.Text) <> "" Then
            ' Only an approver of this request, who got its alert, decides it.
            If GetApprovalValue("SELECT count(code) FROM alertnotification Where wddcode=@wdd and toUsercd=@user") = "0" Then Exit Sub

            'Save Decision

            strSQL = "Update appstatus set " & _
                     "   `status` = '" & MySqlHelper.EscapeString(cboDecision.SelectedValue) & "', " & _
                     "   comment = '" & MySqlHelper.EscapeString(Trim(txtApprovalRemarks.Text)) & "'" & _
                     "Where wddCode = '" & strWddCode & "'"
            ' The decision is written before the continuation query runs, so the approved and
            ' rejected counts below include it.
            oBase.RunSQL(strSQL, Session("dbName"))

            'Continuation Logic
            strSQL = "SELECT ifnull(m.title,'') as title, " & _
                           "        ifnull(u.usercd,'') as requestor, " & _
                           "        a.status,        ifnull(a.comment,'') as comment,        a.objType, " & _
                           "       a.transNo,        a.wddCode,        a.WtmCode,        a.CurrStep, " & _
                           "       ifnull((SELECT COUNT(wddcode) " & _
                           "              from appstatus " & _
                           "              where `status`='A' " & _
                           "                    and CurrStep=a.CurrStep " & _
                           "                    and transNo=a.transNo " & _
                           "                    and wtmCode=a.wtmCode " & _
                           "                    and objType=a.objType " & _
                           "              ),0) as NoOfApproved, " & _
                           "       ifnull((SELECT COUNT(wddcode) " & _
                           "              from appstatus " & _
                           "              where `status`='R' " & _
                           "                    and CurrStep=a.CurrStep " & _
                           "                    and transNo=a.transNo " & _
                           "                    and wtmCode=a.wtmCode " & _
                           "                    and objType=a.objType " & _
                           "              ),0) as NoOfRejected, " & _
                           "       ifnull((Case d.approvalStat " & _
                           "                When 1 then 'Pending' " & _
                           "                When 2 then 'Approved' " & _
                           "                when 3 then 'Rejected' when 4 then 'For Edit' " & _
                           "                End),'') as docApprovalStat, " & _
                           "        ifnull((select Count(wstcode) from apptemp2 where wtmCode=a.wtmCode),0) as noofStage, " & _
                           "        ifnull((select sortID from apptemp2 where wtmCode=a.wtmCode and wstCode=a.CurrStep),0) as currentStage, " & _
                           "        ifnull(a.MaxReqr,0) as MaxReqr, " & _
                           "        ifnull(a.MaxRejReqr,0) as MaxRejReqr " & _
                           "FROM appstatus a " & _
                           "Left Join Menu m on a.objType=m.menuID " & _
                           "Left Join users u on a.fromuserID=u.userID " & _
                           "Left Join " & strTable & " d on d.draftNo=a.transNo " & _
                           "Where a.wddCode='" & strWddCode & "' " & _
                           "Order by a.dtadded desc "
            ' Counts rows with 'A' and 'R' that share this row's step, transaction, template and
            ' object type. It also reads the template's stage count, the current stage's sortID,
            ' and the thresholds MaxReqr and MaxRejReqr.
            odt = oBase.GetSQLQuery(strSQL, Session("dbName"))

            ' With neither threshold reached, the handler exits early and the popup fields are not
            ' reset. Example: with MaxReqr 2, one approval, MaxRejReqr 1 and no rejection, it
            ' exits. A second approval brings NoOfApproved to 2, and the approved branch runs.
            For Each odr In odt.Rows
                ' A For Edit decision skips the counting. The requestor is messaged, and
                ' approvalStat becomes 4 only when SendMessage returns 0.
                If odr("status") = "E" Then
                    'Transaction is for Edit
                    If QUserAccess.SendMessage(Session("usercd"), odr("requestor"), "Re: Request for Approval (For Edit) ", Trim(txtApprovalRemarks.Text), Session("dbName"), odr("objType"), odr("transNo")) = 0 Then
                        strSQL = "Update " & strTable & " set " & _
                                 "   approvalStat = 4 " & _
                                 "Where draftNo = '" & odr("transNo") & "'"
                        oBase.RunSQL(strSQL, Session("dbName"))
                    End If

                    ScriptManager.RegisterClientScriptBlock(Me.Page,
                                                            GetType(System.Web.UI.Page),
                                                            "Popup",
                                                            "HideApproval();",
                                                            True)

                Else
                    'Transaction is Approved/Rejected
                    If odr("MaxReqr") > odr("NoOfApproved") And odr("MaxRejReqr") > odr("NoOfRejected") Then
                        'Can't Continue
                        Exit Sub
                    Else
                        ' Approval is checked before rejection, so when both thresholds are met
                        ' the request counts as approved. The stage count is compared with the
                        ' current stage's sortID. With 3 stages, sortID 2 notifies the next stage,
                        ' while sortID 3 is final. This assumes sortIDs are numbered 1 upward.
                        If odr("MaxReqr") <= odr("NoOfApproved") Then
                            'Approved
                            If odr("noofStage") > odr("currentStage") Then
                                'Please notify other user in next stage.
                                If QUserAccess.SendNotification(odr("requestor"), odr("objType"), odr("transNo"), txtApprovalRemarks.Text, Session("dbName")) = 0 Then
                                    ' The popup is hidden only when SendNotification returns 0.
                                    ScriptManager.RegisterClientScriptBlock(Me.Page,
                                                                            GetType(System.Web.UI.Page),
                                                                            "Popup",
                                                                            "HideApproval();",
                                                                            True)
                                End If
                            Else
                                ' Last stage approved. The header's approvalStat is set to 2 only
                                ' after the message to the requestor succeeds. The popup closes
                                ' either way.
                                If QUserAccess.SendMessage(Session("usercd"), odr("requestor"), "Re: Request for Approval (Approved) ", Trim(txtApprovalRemarks.Text), Session("dbName"), odr("objType"), odr("transNo")) = 0 Then
                                    strSQL = "Update " & strTable & " set " & _
                                             "   approvalStat = 2 " & _
                                             "Where draftNo = '" & odr("transNo") & "'"
                                    oBase.RunSQL(strSQL, Session("dbName"))
                                End If

                                ScriptManager.RegisterClientScriptBlock(Me.Page,
                                                                            GetType(System.Web.UI.Page),
                                                                            "Popup",
                                                                            "HideApproval();",
                                                                            True)
                            End If
                        Else
                            ' Rejected: approvalStat is set to 3 under the same message-first
                            ' rule.
                            If odr("MaxRejReqr") <= odr("NoOfRejected") Then
                                'Rejected
                                If QUserAccess.SendMessage(Session("usercd"), odr("requestor"), "Re: Request for Approval (Denied) ", Trim(txtApprovalRemarks.Text), Session("dbName"), odr("objType"), odr("transNo")) = 0 Then
                                    strSQL = "Update " & strTable & " set " & _
                                             "   approvalStat = 3 " & _
                                             "Where draftNo = '" & odr("transNo") & "'"
                                    oBase.RunSQL(strSQL, Session("dbName"))
                                End If

                                ScriptManager.RegisterClientScriptBlock(Me.Page,
                                                                            GetType(System.Web.UI.Page),
                                                                            "Popup",
                                                                            "HideApproval();",
                                                                            True)
                            End If
                        End If
                    End If


                End If
            Next

        End If

        ' Resets every popup field and hidden value so the next popup starts at 'P' with empty
        ' text. This is reached unless the thresholds caused an early exit.
        cboDecision.SelectedValue = "P"
        txtApprovalRemarks.Text = ""

        txtRequestor.Text = ""
        txtDocument.Text = ""
        txtDocStatus.Text = ""
        txtDocTransNo.Text = ""
        txtobjType.Text = ""
        txtWddCode.Text = ""

        txtAlertCode.Text = ""
        txtTempDraftNo.Text = ""
        txtTempUrl.Text = ""
    End Sub

    ''' <summary>
    ''' Hands the draft number to the target page through Session("transNo"), then redirects to the
    ''' URL the client placed in txtTempUrl.
    ''' </summary>
    Protected Sub btnGotoDocument_Click(sender As Object, e As EventArgs) Handles btnGotoDocument.Click
        Session("transNo") = txtTempDraftNo.Text
        Response.Redirect(txtTempUrl.Text)

        cboDecision.SelectedValue = "P"
        txtApprovalRemarks.Text = ""

        txtRequestor.Text = ""
        txtDocument.Text = ""
        txtDocStatus.Text = ""
        txtDocTransNo.Text = ""
        txtobjType.Text = ""
        txtWddCode.Text = ""

        txtAlertCode.Text = ""
        txtTempDraftNo.Text = ""
        txtTempUrl.Text = ""
    End Sub

    ''' <summary>
    ''' Searches postable accounts with validFor 'N' by code or name substring. "banks" also
    ''' requires Finanse 'Y'. "service" returns at most 20 rows. Any other type returns all matches.
    ''' </summary>
    Protected Sub btnSearchGL_Click(sender As Object, e As EventArgs) Handles btnSearchGL.Click
        Dim odt As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        If Trim(txtSearchType.Text) = "banks" Then
            strSQL = "select acctCode as accountNo, " & _
                      "       acctName as accountName " & _
                      "From oact  " & _
                      "where Postable = 'Y' " & _
                      "    and validFor = 'N' " & _
                      "    and Finanse = 'Y' " & _
                      "    and (acctCode like '%" & MySqlHelper.EscapeString(Trim(txtFindGL.Text).Replace("\", "\\")) & "%' " & _
                      "        or acctName like '%" & MySqlHelper.EscapeString(Trim(txtFindGL.Text).Replace("\", "\\")) & "%') " & _
                      "Order by acctCode "
        ElseIf Trim(txtSearchType.Text) = "service" Then
            strSQL = "select acctCode as accountNo, " & _
                      "       acctName as accountName " & _
                      "From oact  " & _
                      "where Postable = 'Y' " & _
                      "    and validFor = 'N' " & _
                      "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " & _
                      "    and (acctCode like '%" & MySqlHelper.EscapeString(Trim(txtFindGL.Text).Replace("\", "\\")) & "%' " & _
                      "        or acctName like '%" & MySqlHelper.EscapeString(Trim(txtFindGL.Text).Replace("\", "\\")) & "%') " & _
                      "Order by acctCode Limit 20 "
        Else
            strSQL = "select acctCode as accountNo, " & _
                      "       acctName as accountName " & _
                      "From oact  " & _
                      "where Postable = 'Y' " & _
                      "    and validFor = 'N' " & _
                      "    and (acctCode like '%" & MySqlHelper.EscapeString(Trim(txtFindGL.Text).Replace("\", "\\")) & "%' " & _
                      "        or acctName like '%" & MySqlHelper.EscapeString(Trim(txtFindGL.Text).Replace("\", "\\")) & "%') " & _
                      "Order by acctCode "
        End If

        ' The grid is bound and made visible before the popup script runs, so the popup opens
        ' showing the results.
        odt = oBase.GetSQLQuery(strSQL, Session("dbName"))
        gvSearchGL.DataSource = odt
        gvSearchGL.DataBind()

        gvSearchGL.Visible = True

        ScriptManager.RegisterClientScriptBlock(Me.Page,
                                                GetType(System.Web.UI.Page),
                                                "Popup",
                                                "ShowSearchGL();",
                                                True)
    End Sub

    ''' <summary>
    ''' The first two cells hold the account number and name. Only the number is passed to the
    ''' client's SelectGL, after the grid and search fields are cleared for the next search.
    ''' </summary>
    Protected Sub OnSelectedSearchGLIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvSearchGL.SelectedIndexChanged
        Dim firstname As String = gvSearchGL.SelectedRow.Cells(0).Text
        Dim lastname As String = gvSearchGL.SelectedRow.Cells(1).Text

        gvSearchGL.DataSource = Nothing
        gvSearchGL.DataBind()

        gvSearchGL.Visible = False

        txtFindGL.Text = ""
        txtSearchType.Text = ""

        ScriptManager.RegisterClientScriptBlock(Me.Page,
                                                GetType(System.Web.UI.Page),
                                                "Pop",
                                                "SelectGL('" & firstname & "');",
                                                True)
    End Sub

    ''' <summary>
    ''' There is no Handles clause, so this runs only when markup wires it as a click handler. It
    ''' sets pagesession to 0.
    ''' </summary>
    Protected Sub removeSessionPage_Click(sender As Object, e As EventArgs)
        Session("pagesession") = 0
    End Sub
End Class
