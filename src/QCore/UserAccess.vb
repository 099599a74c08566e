Imports System.Data
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Namespace Global.QCore.QAccess

    ''' <summary>
    ''' Module access by role, and the document approval workflow.
    ''' Access: users.roleID (none means role 1, as at login) and roleaccess.accessType of that role
    ''' for the module: 'FullAccess', 'ReadOnly', anything else or no row is no access.
    ''' Approval: a template (apptemp: wtmCode, objType = module, isActive) lists the users whose
    ''' documents need approval (apptemp1: WtmCode, UserID) and its stages in order (apptemp2:
    ''' wtmCode, wstCode, sortID, MaxReqr approvals and MaxRejReqr rejections that decide a stage),
    ''' each stage with its approvers (apptemp3: wtmCode, wstCode, UserID). A request gives every
    ''' approver of a stage one appstatus row ('P') and one alertnotification pointing at it; the
    ''' decisions are taken in Site.Master, which asks for the next stage with SendNotification.
    ''' </summary>
    Public Class UserAccess

        ''' <summary>
        ''' The names the pages use, three values: no access (zero), read only, full access.
        ''' </summary>
        Public Enum AccessType
            NoAccess = 0
            None = 0
            Denied = 0
            Deny = 0
            ACCESS_DENIED = 0
            accessDisabled = 0
            Forbidden = 0
            NA = 0
            NO_ACCESS = 0
            NotAllowed = 0
            [ReadOnly] = 1
            READ_ONLY = 1
            ViewOnly = 1
            View = 1
            Views = 1
            View_only = 1
            Viewer = 1
            Read = 1
            ReadAccess = 1
            CanRead = 1
            accessReadOnly = 1
            DisplayOnly = 1
            Browse = 1
            Full = 2
        End Enum

        ''' <summary>
        ''' Module ids: the menuID of each module's row in table menu (db/menu.sql), as roleaccess,
        ''' rptlout, appstatus.objType and alertnotification.fromModuleID hold them. Every name a
        ''' page uses takes the id of the module that page belongs to.
        ''' </summary>
        Public Enum QObjModules
            SalesQuotation = 33
            SalesQuotationTransactions = 33
            SalesOrder = 34
            modSalesOrder = 34
            modSOTagging = 13
            Delivery = 35
            mod_Delivery = 35
            Dispatch = 14
            DeliveryMonitoring = 14
            ARInvoice = 39
            ARI = 39
            AR_Invoice = 39
            ARReserveInvoice = 58
            modARReserveInvoice = 58
            ARDownpaymentInvoice = 16
            ARDP = 16
            ARCM = 60
            ARCreditMemoForm = 60
            AR_CREDIT_MEMO = 60
            RECEIPT_RETURN = 36
            Returning = 36
            Returns = 36
            SALES_LAYAWAY = 17
            SalesOpportunity = 18
            PurchaseOrder = 23
            modPurchaseOrder = 23
            GoodsReceiptPurchaseOrder = 24
            GoodsReceiptPOForm = 24
            APInvoices = 40
            modAPDirectInvoice = 40
            APCreditMemo = 54
            MonthlyConsumptionForecast = 27
            GoodsIssue = 31
            mdGoodsIssueForm = 31
            GoodsReceipt = 32
            modGoodsReceipt = 32
            Goods_Receipt = 32
            InventoryTransfer = 66
            InventoryTransferOut = 30
            Transfer_Out_Entry = 30
            Transfer_In_Entry = 28
            PRODUCTION = 74
            PRODUCTION_UTILITIES_PARENT_WO = 74
            incomingPayment = 45
            OutgoingPaymentForm = 46
            ACTIONS_RECONCILIATION = 49
            JournalEntry = 51
            moOtherTender = 64
            menu_ServiceIteneraryForm = 94
            ServiceTeams = 95
            PlateNoList = 96
            PMSets = 97
        End Enum

        Public Function GetUserAccess(ByVal usercd As String, ByVal moduleID As QObjModules, ByVal dbName As String) As AccessType
            Dim sql As String = "SELECT r.accessType FROM users u " &
                                "JOIN roleaccess r ON r.roleID = ifnull(u.roleID, '1') " &
                                "WHERE u.usercd = @usercd AND r.moduleID = @moduleID " &
                                "ORDER BY r.accessID DESC LIMIT 1"
            Dim dt As DataTable = Query(dbName, sql, "@usercd", usercd, "@moduleID", CInt(moduleID))

            If dt.Rows.Count > 0 Then
                Select Case Convert.ToString(dt.Rows(0)("accessType"))
                    Case "FullAccess"
                        Return AccessType.Full
                    Case "ReadOnly"
                        Return AccessType.ReadOnly
                End Select
            End If

            Return AccessType.NoAccess
        End Function

        ''' <summary>
        ''' True when an active template of the module lists the user among those whose documents
        ''' need approval, and has at least one stage.
        ''' </summary>
        Public Function CheckIfNeedsApproval(ByVal usercd As String, ByVal moduleID As QObjModules, ByVal dbName As String, Optional ByVal transNo As String = "") As Boolean
            Return GetTemplate(usercd, moduleID, dbName).Rows.Count > 0
        End Function

        ''' <summary>
        ''' Sends the document for approval to the approvers of its next stage: the first stage,
        ''' unless the stage of its latest request is approved, then the stage after it. Marks the
        ''' draft Pending (approvalStat 1) in the module's header table. Returns 0 when sent, 1 when
        ''' there is no template, stage or approver to send to, or the database refused.
        ''' </summary>
        Public Function SendNotification(ByVal usercd As String, ByVal moduleID As QObjModules, ByVal transNo As String, ByVal remarks As String, ByVal dbName As String) As Integer
            Try
                Dim template As DataTable = GetTemplate(usercd, moduleID, dbName)
                If template.Rows.Count = 0 Then Return 1
                Dim wtmCode As Object = template.Rows(0)("wtmCode")
                Dim userID As Object = template.Rows(0)("userid")

                Dim stages As DataTable = Query(dbName, "SELECT wstCode, sortID, ifnull(MaxReqr,1) as MaxReqr, ifnull(MaxRejReqr,1) as MaxRejReqr FROM apptemp2 WHERE wtmCode = @wtm ORDER BY sortID", "@wtm", wtmCode)
                If stages.Rows.Count = 0 Then Return 1

                Dim stage As DataRow = stages.Rows(0)
                Dim last As DataTable = Query(dbName, "SELECT CurrStep, " &
                                              "(SELECT count(*) FROM appstatus x WHERE x.objType = a.objType AND x.transNo = a.transNo AND x.wtmCode = a.wtmCode AND x.CurrStep = a.CurrStep AND x.status = 'A') as NoOfApproved " &
                                              "FROM appstatus a WHERE a.objType = @obj AND a.transNo = @trans AND a.wtmCode = @wtm " &
                                              "ORDER BY a.dtadded DESC, cast(a.wddCode as unsigned) DESC LIMIT 1",
                                              "@obj", CInt(moduleID), "@trans", transNo, "@wtm", wtmCode)
                If last.Rows.Count > 0 Then
                    For i As Integer = 0 To stages.Rows.Count - 1
                        If Convert.ToString(stages.Rows(i)("wstCode")) = Convert.ToString(last.Rows(0)("CurrStep")) Then
                            If Convert.ToInt32(last.Rows(0)("NoOfApproved")) >= Convert.ToInt32(stages.Rows(i)("MaxReqr")) Then
                                If i = stages.Rows.Count - 1 Then Return 1
                                stage = stages.Rows(i + 1)
                            End If
                            Exit For
                        End If
                    Next
                End If

                Dim approvers As DataTable = Query(dbName, "SELECT u.usercd FROM apptemp3 s JOIN users u ON u.userid = s.UserID WHERE s.wtmCode = @wtm AND s.wstCode = @wst", "@wtm", wtmCode, "@wst", stage("wstCode"))
                If approvers.Rows.Count = 0 Then Return 1

                Dim tableHeader As String = GetTableHeader(CInt(moduleID), dbName)

                Using conn As MySqlConnection = New QCommon().GetConnection(dbName)
                    conn.Open()
                    Using tran As MySqlTransaction = conn.BeginTransaction()
                        For Each approver As DataRow In approvers.Rows
                            Dim wddCode As Long = Convert.ToInt64(Command(conn, tran, "SELECT ifnull(max(cast(wddCode as unsigned)),0) + 1 FROM appstatus").ExecuteScalar())

                            Command(conn, tran, "INSERT INTO appstatus (wddCode, objType, transNo, wtmCode, CurrStep, status, fromuserID, MaxReqr, MaxRejReqr, dtadded) " &
                                    "VALUES (@wdd, @obj, @trans, @wtm, @wst, 'P', @from, @maxReqr, @maxRejReqr, now())",
                                    "@wdd", wddCode, "@obj", CInt(moduleID), "@trans", transNo, "@wtm", wtmCode, "@wst", stage("wstCode"),
                                    "@from", userID, "@maxReqr", stage("MaxReqr"), "@maxRejReqr", stage("MaxRejReqr")).ExecuteNonQuery()

                            Command(conn, tran, "INSERT INTO alertnotification (AlertType, Priority, Subject, UserText, fromUsercd, dtAdded, isOpened, toUserCd, IsActive, fromModuleID, transNo, wddCode) " &
                                    "VALUES ('M', 'M', 'Request for Approval', @text, @from, now(), 0, @to, 1, @obj, @trans, @wdd)",
                                    "@text", remarks, "@from", usercd, "@to", approver("usercd"), "@obj", CInt(moduleID), "@trans", transNo, "@wdd", wddCode).ExecuteNonQuery()
                        Next

                        If tableHeader <> "" Then
                            Command(conn, tran, "UPDATE " & tableHeader & " SET approvalStat = 1 WHERE draftNo = @trans", "@trans", transNo).ExecuteNonQuery()
                        End If

                        tran.Commit()
                    End Using
                End Using

                Return 0
            Catch ex As MySqlException
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' A message from one user to another about a document of a module. Returns 0 when sent.
        ''' </summary>
        Public Function SendMessage(ByVal fromUsercd As String, ByVal toUsercd As String, ByVal subject As String, ByVal message As String, ByVal dbName As String, ByVal moduleID As String, ByVal transNo As String) As Integer
            Try
                Using conn As MySqlConnection = New QCommon().GetConnection(dbName)
                    conn.Open()
                    Command(conn, Nothing, "INSERT INTO alertnotification (AlertType, Priority, Subject, UserText, fromUsercd, dtAdded, isOpened, toUserCd, IsActive, fromModuleID, transNo, wddCode) " &
                            "VALUES ('M', 'M', @subject, @text, @from, now(), 0, @to, 1, @obj, @trans, 0)",
                            "@subject", subject, "@text", message, "@from", fromUsercd, "@to", toUsercd, "@obj", moduleID, "@trans", transNo).ExecuteNonQuery()
                End Using
                Return 0
            Catch ex As MySqlException
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' Called after a document has been printed: True when the document is in its module's
        ''' header table. No table holds a printed flag, so nothing is written.
        ''' </summary>
        Public Function TaggedAsPrinted(ByVal moduleID As String, ByVal transNo As String, ByVal usercd As String, ByVal dbName As String) As Boolean
            Dim id As Integer
            If Not Integer.TryParse(moduleID, id) OrElse String.IsNullOrEmpty(transNo) Then Return False

            Dim tableHeader As String = GetTableHeader(id, dbName)
            If tableHeader = "" Then Return False

            Try
                Return Query(dbName, "SELECT transNo FROM " & tableHeader & " WHERE transNo = @trans", "@trans", transNo).Rows.Count > 0
            Catch ex As MySqlException
                Return False
            End Try
        End Function

        Private Function GetTemplate(ByVal usercd As String, ByVal moduleID As QObjModules, ByVal dbName As String) As DataTable
            Return Query(dbName, "SELECT t.wtmCode, u.userid FROM apptemp t " &
                                 "JOIN apptemp1 o ON o.WtmCode = t.wtmCode " &
                                 "JOIN users u ON u.userid = o.UserID " &
                                 "WHERE t.objType = @obj AND t.isActive = 1 AND u.usercd = @usercd " &
                                 "AND EXISTS (SELECT 1 FROM apptemp2 s WHERE s.wtmCode = t.wtmCode) " &
                                 "ORDER BY t.wtmCode LIMIT 1",
                         "@obj", CInt(moduleID), "@usercd", usercd)
        End Function

        ''' <summary>
        ''' The module's document header table (menu.tableHeader), as a plain identifier, or "".
        ''' </summary>
        Private Function GetTableHeader(ByVal moduleID As Integer, ByVal dbName As String) As String
            Dim dt As DataTable = Query(dbName, "SELECT ifnull(tableHeader,'') as tableHeader FROM menu WHERE menuID = @menu", "@menu", moduleID)
            If dt.Rows.Count = 0 Then Return ""
            Return Regex.Replace(Convert.ToString(dt.Rows(0)("tableHeader")), "[^\w.]", "")
        End Function

        Private Function Query(ByVal dbName As String, ByVal sql As String, ByVal ParamArray nameValues() As Object) As DataTable
            Dim dt As New DataTable
            Using conn As MySqlConnection = New QCommon().GetConnection(dbName)
                Using adapter As New MySqlDataAdapter(Command(conn, Nothing, sql, nameValues))
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Private Function Command(ByVal conn As MySqlConnection, ByVal tran As MySqlTransaction, ByVal sql As String, ByVal ParamArray nameValues() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, conn, tran)
            For i As Integer = 0 To nameValues.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
            Return cmd
        End Function

    End Class

End Namespace
