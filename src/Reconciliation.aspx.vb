Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore.QAccess
Imports VB = Microsoft.VisualBasic
''' <summary>
''' Lists the open documents for one customer or vendor in one currency, lets the user tick rows and
''' enter amounts, and then posts those amounts as reconciliation records and new balances.
''' Page_Load checks the session and module access, and on first load PopulateList builds a
''' three-part UNION query chosen by Session("rtype") and binds it to gvList. While binding,
''' gvList_RowDataBound colours each row and adds the signed balances into totalvalue, which the
''' footer then shows. btnModify_Click switches edit mode by reading the button's own caption,
''' because isEditMode does not survive a postback. btnReconcile_Click writes every ticked row in a
''' single transaction, picking the tables to update from the prefix of the transaction number, and
''' then rebinds the grid.
''' </summary>
Public Class Reconciliation
    Inherits System.Web.UI.Page

    ''Variables
    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess

    ''' <summary>
    ''' An ordinary instance field, so it is False again on each postback because the page object is
    ''' rebuilt; it only means something inside the request that sets it.
    ''' </summary>
    Dim isEditMode As Boolean = False
    ''' <summary>
    ''' Running sum of the signed amountBalance of the bound data rows. It is filled during DataBind
    ''' and read when the footer row is bound.
    ''' </summary>
    Dim totalvalue As Double = 0.0

    Private FirstControl As Integer = 0
    Private GriDefinedFieldsCount As Integer = 2

    ''' <summary>
    ''' Looks up the user's rights on the reconciliation module in the session's database.
    ''' Response.Redirect with a single argument ends the response, so no page code runs after a
    ''' denial.
    ''' </summary>
    Public Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.ACTIONS_RECONCILIATION, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NA Then
            Response.Redirect("../AccessDeniedForm.aspx")
        End If
    End Sub
    ''' <summary>
    ''' The login check comes before the access check because the access lookup needs
    ''' Session("usercd"). Only the first load queries the database; postbacks keep the grid from
    ''' view state, and the handlers rebind it when the data changes.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("usercd") = Nothing Or Session("code") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        CheckUserAccess()
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    ''' <summary>
    ''' Exposes isEditMode, so it has the same lifetime of one request.
    ''' </summary>
    Protected Property IsInEditMode() As Boolean
        Get
            Return isEditMode
        End Get
        Set(ByVal value As Boolean)
            isEditMode = value
        End Set
    End Property

    ''' <summary>
    ''' Kept in ViewState so the last sort direction survives postbacks. When nothing is stored yet
    ''' it reads as "ASC".
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' Passes only the column name; the direction is flipped inside PopulateList, so each header
    ''' click reverses the order whichever column was clicked.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub
    ''' <summary>
    ''' Picks the customer or vendor query, runs it through BasePage.GetSQLQuery, and binds either
    ''' the table or a sorted DataView of it. Session values are placed inside single-quoted
    ''' literals after going through EscapeSql.
    ''' </summary>
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sqlstr As String = ""
        ' Customer side, three parts: open invoices with a positive balance, open incoming
        ' payments not tied to an invoice (invoicetransno = ''), and AR credit memos with a
        ' positive balance. For invoices and memos, the max(reconid) subquery finds the newest
        ' reconTrans row for each transno, and ifnull uses its paid and balance figures when such
        ' a row exists, falling back to the header columns otherwise. Payments and credit memos
        ' get isNegative '1' and a balance multiplied by -1, so an invoice of 500 and a memo of
        ' 200 show as 500 and -200 and add up to 300.
        If Session("rtype") = "customer" Then
            sqlstr = "(select inv.transno as transno, inv.transdate transdate, inv.deliverydate deliverydate, inv.totalpaymentdue totalpaymentdue, 
ifnull(rt.amountpaid, inv.amountPaid) amountPaid, ifnull(rt.amountbalance, inv.amountBalance)  amountBalance, '0' isNegative, c.currencyCode currencyCode
From invoiceh inv
inner join customer c on inv.customercode=c.code and inv.currencyCode = '" & EscapeSql(Session("currency")) & "'
Left Join (select max(reconid) as maxrecon, transno from reconTrans group by transno) maxrecon0 on (maxrecon0.transno=inv.transno)
left join reconTrans rt on maxrecon0.maxrecon=rt.reconid
where inv.customercode = '" & EscapeSql(Session("code")) & "' and (inv.status='Open' and inv.amountbalance>0))
UNION ALL
(select ip.transno transno, ip.transdate transdate, null as deliverydate, ip.amntpaid as totalpaymentdue, ifnull(rt.amountpaid, ip.amntpaid) amountPaid, 
(ifnull(rt.amountBalance,ip.amntpaid) * -1) amountBalance, '1' isNegative, c.currencyCode currencyCode
From incomingpaymenth ip
inner join customer c on ip.customercode=c.code
Left Join reconTrans rt on ip.transno=rt.transno and ip.amntdue=rt.amountbalance
where ip.customercode = '" & EscapeSql(Session("code")) & "' And (ip.invoicetransno = '' and ip.status='Open'))
UNION ALL
(select acm.transno transno, acm.transdate transdate, acm.deliverydate deliverydate, acm.totalpaymentdue totalpaymentdue, ifnull(rt.amountPaid, acm.amountPaid) amountPaid, 
(ifnull(rt.amountBalance, acm.amountBalance)  * -1) amountBalance, '1' isNegative, c.currencyCode currencyCode
From arcreditmemoh acm
inner join customer c on acm.customercode=c.code and acm.currencyCode = '" & EscapeSql(Session("currency")) & "'
Left Join (select max(reconid) as maxrecon, transno, amountpaid, amountbalance from reconTrans group by transno) maxrecon1 on (maxrecon1.transno=acm.transno)
left join reconTrans rt on maxrecon1.maxrecon=rt.reconid
where acm.customercode = '" & EscapeSql(Session("code")) & "' And acm.amountbalance>0);"
        Else
            ' Vendor side, built the same way from AP invoices, outgoing payments not tied to an
            ' AP invoice (apinvoicetransno = ''), and AP credit memos. Here the currency condition
            ' sits in the WHERE clause rather than in the join.
            sqlstr = "(select inv.transno as transno, inv.transdate transdate, inv.deliverydate deliverydate, inv.totalpaymentdue totalpaymentdue, 
ifnull(rt.amountpaid, inv.amountPaid) amountPaid, ifnull(rt.amountbalance, inv.amountBalance)  amountBalance, '0' isNegative, inv.currencyCode currencyCode
From apinvoiceh inv
inner join vendor v on inv.vendorcode=v.code
Left Join (select max(reconid) as maxrecon, transno from reconTrans group by transno) maxrecon0 on (maxrecon0.transno=inv.transno)
left join reconTrans rt on maxrecon0.maxrecon=rt.reconid
where inv.vendorcode = '" & EscapeSql(Session("code")) & "' and inv.currencyCode = '" & EscapeSql(Session("currency")) & "' and (inv.status='Open' and inv.amountbalance>0))
UNION ALL
(select op.transno transno, op.transdate transdate, null as deliverydate, op.amntpaid as totalpaymentdue, ifnull(rt.amountpaid, op.amntpaid) amountPaid, 
(ifnull(rt.amountBalance,op.amntpaid) * -1) amountBalance, '1' isNegative, v.currencyCode currencyCode
From outgoingpaymenth op
inner join vendor v on op.vendorcode=v.code
Left Join reconTrans rt on op.transno=rt.transno and op.amntdue=rt.amountbalance
where op.vendorcode = '" & EscapeSql(Session("code")) & "' And (op.apinvoicetransno = '' and op.status='Open'))
UNION ALL
(select apm.transno transno, apm.transdate transdate, apm.deliverydate deliverydate, apm.totalpaymentdue totalpaymentdue, ifnull(rt.amountPaid, apm.amountPaid) amountPaid, 
(ifnull(rt.amountBalance, apm.amountBalance)  * -1) amountBalance, '1' isNegative, apm.currencyCode currencyCode
From apcreditmemoh apm
inner join vendor v on apm.vendorcode=v.code
Left Join (select max(reconid) as maxrecon, transno from reconTrans group by transno) maxrecon1 on (maxrecon1.transno=apm.transno)
left join reconTrans rt on maxrecon1.maxrecon=rt.reconid
where apm.vendorcode = '" & EscapeSql(Session("code")) & "' and apm.currencyCode = '" & EscapeSql(Session("currency")) & "' And apm.amountbalance>0);"
        End If
        ' The column aliases (transno, amountBalance, isNegative and so on) are the names the grid
        ' and gvList_RowDataBound read, so they must stay in line with the markup.
        dt = bp.GetSQLQuery(sqlstr, Session("dbName"))
        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView
            ' The direction is flipped before it is used. With nothing stored, the getter gives
            ' "ASC", which becomes "DESC", so the first click on a column sorts it in descending
            ' order.
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If
        ' DataBind raises gvList_RowDataBound for each data row and then for the footer, and that
        ' is where totalvalue gets filled.
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Reads fixed cell positions: cell 2 holds transno, cell 7 holds the txtAmountPaid template,
    ''' and cell 8 holds the balance text. btnReconcile_Click uses the same positions, so reordering
    ''' the grid's columns would break both.
    ''' </summary>
    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then

            'hide amountbalance
            e.Row.Cells(8).Width = New Unit("1px")

            ' isNegative comes back from the query as the string '1' or '0'; payment and
            ' credit-memo rows are shown in bold red.
            If DataBinder.Eval(e.Row.DataItem, "isNegative") = "1" Then
                e.Row.Cells(7).ForeColor = System.Drawing.Color.Red
                e.Row.Cells(7).Font.Bold = True
            Else
                e.Row.Cells(7).ForeColor = System.Drawing.Color.Black
            End If

            ' Uses the signed value, so payments and credit memos lower the total. Only the rows
            ' the grid actually binds are counted; with paging, that is the rows of the current
            ' page.
            totalvalue = totalvalue + (Convert.ToDouble(DataBinder.Eval(e.Row.DataItem, "amountBalance")))

        End If
        ' The footer is bound after all data rows, so totalvalue is complete at this point.
        If e.Row.RowType = DataControlRowType.Footer Then
            Dim txtTotalAmount As TextBox
            txtTotalAmount = CType(e.Row.FindControl("txtReconTotal"), TextBox)
            ' N2 gives two decimals with group separators, for example 1234.5 becomes "1,234.50".
            txtTotalAmount.Text = Convert.ToDouble(totalvalue).ToString("N2")
            ' The formatted text is converted back to a number by VB for this comparison. A
            ' negative total, meaning credits outweigh invoices, turns red.
            If txtTotalAmount.Text < 0 Then
                txtTotalAmount.ForeColor = System.Drawing.Color.Red
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button caption serves as the mode flag across postbacks. "Reconcile" enters edit mode
    ''' and enables posting; any other caption cancels edit mode, disables posting and rebinds to
    ''' drop unsaved input.
    ''' </summary>
    Protected Sub btnModify_Click(sender As Object, e As EventArgs) Handles btnModify.Click
        If btnModify.Text = "Reconcile" Then
            isEditMode = True
            btnModify.Text = "Cancel"
            btnReconcile.Enabled = True
        Else
            isEditMode = False
            btnModify.Text = "Reconcile"
            btnReconcile.Enabled = False
            PopulateList()
        End If
        ' An amount box is enabled only when its row is ticked and edit mode is on. Rows ticked
        ' after this click stay disabled until the button is clicked again.
        For Each gvr As GridViewRow In gvList.Rows
            If CType(gvr.FindControl("chkRow"), CheckBox).Checked = True And isEditMode = True Then
                CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Enabled = True
            Else
                CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Enabled = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Posts all ticked rows on one connection under a ReadCommitted transaction, so either every
    ''' row is saved or none is. For each row it inserts a reconTrans record and then updates the
    ''' matching schedule and header tables.
    ''' </summary>
    Protected Sub btnReconcile_Click(sender As Object, e As EventArgs) Handles btnReconcile.Click
        Dim bp As New BasePage
        Dim sqlstr As String
        Dim sqlconn As New MySqlConnection
        Dim sqlcmd As New MySqlCommand
        Dim trans As MySqlTransaction = Nothing

        Try

            sqlconn = bp.GetConnection(Session("dbName"))
            sqlconn.Open()
            trans = sqlconn.BeginTransaction(IsolationLevel.ReadCommitted)
            With sqlcmd
                .Connection = sqlconn
                .Transaction = trans
            End With

            For Each gvr As GridViewRow In gvList.Rows
                If CType(gvr.FindControl("chkRow"), CheckBox).Checked = True Then
                    Dim amountbalance As Double = 0.0

                    ' Upper-cased only for matching the prefix; the UPDATE statements below use
                    ' the raw cell text in their WHERE clauses.
                    Dim transno As String = gvr.Cells(2).Text.ToUpper
                    ' Minus signs are stripped from both values, so the arithmetic works on
                    ' magnitudes. A credit showing -200.00 with 50 entered leaves 200 - 50 = 150;
                    ' entering 250 gives -50, which is not zero and so stays Open.
                    amountbalance = Convert.ToDouble(gvr.Cells(8).Text.Replace("-", "")) - Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", ""))

                    ' Status is Closed only when the new balance is exactly 0. PopulateList later
                    ' reads back the row with the highest reconid for each transno. Now() is
                    ' evaluated by the database server.
                    sqlstr = "INSERT INTO reconTrans (transno,amountPaid,amountBalance,reconDate,reconStatus) " & _
                        "VALUES ('" & EscapeSql(transno) & "', '" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & "', '" & amountbalance.ToString() & "', Now(), '" & IIf(amountbalance = 0, "Closed", "Open") & "')"
                    sqlcmd.CommandText = sqlstr
                    sqlcmd.CommandType = CommandType.Text
                    sqlcmd.ExecuteNonQuery()

                    ' IndexOf finds the text anywhere in the number, so ARCM must be tested before
                    ' AR and APCM before AP; otherwise a credit memo would be treated as an
                    ' invoice. Each branch runs its schedule update straight away and leaves the
                    ' header update in sqlstr for the shared execute after the If block.
                    If transno.IndexOf("ARCM") > -1 Then
                        sqlstr = "update arcreditmemoschedule set amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                        sqlcmd.CommandText = sqlstr
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.ExecuteNonQuery()
                        sqlstr = "update arcreditmemoh set status='" & IIf(amountbalance = 0, "Closed", "Open") & "', amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                    ElseIf transno.IndexOf("AR") > -1 Then
                        sqlstr = "update invoiceschedule set amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                        sqlcmd.CommandText = sqlstr
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.ExecuteNonQuery()
                        ' At zero balance AR invoice headers get the status "Paid", while every
                        ' other branch uses "Closed".
                        sqlstr = "update invoiceh set status='" & IIf(amountbalance = 0, "Paid", "Open") & "',amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                    ElseIf transno.IndexOf("INPAY") > -1 Then
                        sqlstr = "update incomingpaymentschedule set totalpayment=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                        sqlcmd.CommandText = sqlstr
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.ExecuteNonQuery()
                        sqlstr = "update incomingpaymenth set status='" & IIf(amountbalance = 0, "Closed", "Open") & "',amntpaid=amntpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amntdue=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                    ElseIf transno.IndexOf("APCM") > -1 Then
                        sqlstr = "update apcreditmemoschedule set amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                        sqlcmd.CommandText = sqlstr
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.ExecuteNonQuery()
                        sqlstr = "update apcreditmemoh set status='" & IIf(amountbalance = 0, "Closed", "Open") & "', amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                    ElseIf transno.IndexOf("AP") > -1 Then
                        sqlstr = "update apinvoiceschedule set amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                        sqlcmd.CommandText = sqlstr
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.ExecuteNonQuery()
                        sqlstr = "update apinvoiceh set status='" & IIf(amountbalance = 0, "Closed", "Open") & "',amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                    ElseIf transno.IndexOf("OUTPAY") > -1 Then
                        sqlstr = "update outgoingpaymentschedule set totalpayment=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                        sqlcmd.CommandText = sqlstr
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.ExecuteNonQuery()
                        sqlstr = "update outgoingpaymenth set status='" & IIf(amountbalance = 0, "Closed", "Open") & "',amntpaid=amntpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amntdue=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                    End If

                    ' Runs the header UPDATE prepared by whichever prefix branch matched.
                    sqlcmd.CommandText = sqlstr
                    sqlcmd.CommandType = CommandType.Text
                    sqlcmd.ExecuteNonQuery()
                End If
            Next
            ' A single commit covers all ticked rows; nothing is saved before this point.
            trans.Commit()
            sqlcmd.Dispose()
            sqlconn.Close()

            ShowPopupMessage("Reconciliation Successful!", "Success!")


        Catch ex As Exception
            ' Rollback sits in its own Try so that a failure while rolling back still shows the
            ' original error. Apostrophes are removed because the message is placed inside a
            ' single-quoted JavaScript string.
            Try
                trans.Rollback()
                sqlcmd.Dispose()
                sqlconn.Close()

                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            Catch ex2 As Exception
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End Try

        ' Runs whether saving succeeded or failed: it leaves edit mode and rebinds, so the grid
        ' shows the stored balances.
        isEditMode = False
        btnModify.Text = "Reconcile"
        btnReconcile.Enabled = False
        PopulateList()

    End Sub

    ''' <summary>
    ''' Single-row form of the posting logic. It uses the same balance formula and the same prefix
    ''' order, running most statements through BasePage.RunSQL.
    ''' </summary>
    Public Sub InsertReconcile(ByVal gvr As GridViewRow)

        Dim bp As New BasePage
        Dim sqlstr As String
        Dim sqlconn As New MySqlConnection
        Dim sqlcmd As New MySqlCommand
        'start transaction

        sqlconn = bp.GetConnection(Session("dbName"))
        sqlconn.Open()
        ' Opens a Serializable transaction on its own connection; only the final header statement
        ' runs through sqlcmd on it.
        Dim trans As MySqlTransaction = sqlconn.BeginTransaction(IsolationLevel.Serializable)
        With sqlcmd
            .Connection = sqlconn
            .Transaction = trans
        End With


        Try
            Dim amountbalance As Double = 0.0
            Dim transno As String = gvr.Cells(2).Text.ToUpper
            ' Same as in btnReconcile_Click: magnitudes from cells 8 and 7, so a balance of 300
            ' with 120 entered leaves 180.
            amountbalance = Convert.ToDouble(gvr.Cells(8).Text.Replace("-", "")) - Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", ""))

            sqlstr = "INSERT INTO reconTrans (transno,amountPaid,amountBalance,reconDate,reconStatus) " & _
                "VALUES ('" & EscapeSql(transno) & "', '" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & "', '" & amountbalance.ToString() & "', Now(), '" & IIf(amountbalance = 0, "Closed", "Open") & "')"
            bp.RunSQL(sqlstr, Session("dbName"))

            ' ARCM and APCM are tested before AR and AP for the same substring reason as in
            ' btnReconcile_Click.
            If transno.IndexOf("ARCM") > -1 Then
                sqlstr = "update arcreditmemoh set status='" & IIf(amountbalance = 0, "Closed", "Open") & "', amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
            ElseIf transno.IndexOf("AR") > -1 Then
                sqlstr = "update invoiceschedule set amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                bp.RunSQL(sqlstr, Session("dbName"))
                sqlstr = "update invoiceh set status='" & IIf(amountbalance = 0, "Closed", "Open") & "',amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
            ElseIf transno.IndexOf("INPAY") > -1 Then
                sqlstr = "update incomingpaymentschedule set totalpayment=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                bp.RunSQL(sqlstr, Session("dbName"))
                sqlstr = "update incomingpaymenth set status='" & IIf(amountbalance = 0, "Closed", "Open") & "',amntpaid=amntpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amntdue=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
            ElseIf transno.IndexOf("APCM") > -1 Then
                sqlstr = "update apcreditmemoh set status='" & IIf(amountbalance = 0, "Closed", "Open") & "', amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
            ElseIf transno.IndexOf("AP") > -1 Then
                sqlstr = "update apinvoiceschedule set amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                bp.RunSQL(sqlstr, Session("dbName"))
                sqlstr = "update apinvoiceh set status='" & IIf(amountbalance = 0, "Closed", "Open") & "',amountpaid=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
            ElseIf transno.IndexOf("OUTPAY") > -1 Then
                sqlstr = "update outgoingpaymentschedule set totalpayment=amountpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amountbalance=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
                bp.RunSQL(sqlstr, Session("dbName"))
                sqlstr = "update outgoingpaymenth set status='" & IIf(amountbalance = 0, "Closed", "Open") & "',amntpaid=amntpaid+" & Convert.ToDouble(CType(gvr.Cells(7).FindControl("txtAmountPaid"), TextBox).Text.Replace("-", "")).ToString() & ", amntdue=" & amountbalance.ToString() & " where transno='" & EscapeSql(gvr.Cells(2).Text) & "'"
            End If
            ' Runs the header statement left in sqlstr on the transaction command. Any exception
            ' from the block is caught, and nothing further is done with it.
            sqlcmd.CommandText = sqlstr
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.ExecuteNonQuery()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebinds with no sort expression, so a new page comes back in query order and the stored
    ''' direction is not flipped.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    ''' <summary>
    ''' Resets the previously selected row to white before shading the new one, so only one row
    ''' looks selected.
    ''' </summary>
    Private Sub gvList_SelectedIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewSelectEventArgs) Handles gvList.SelectedIndexChanging
        If gvList.SelectedRow IsNot Nothing Then gvList.SelectedRow.BackColor = System.Drawing.Color.White
        gvList.Rows(e.NewSelectedIndex).BackColor = System.Drawing.Color.DarkGray
    End Sub

    ''' <summary>
    ''' Registers an inline call to AlertMessage with the text inside single quotes. With a fixed
    ''' type and the key "Alert", only the first block registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Convert.ToString turns a missing session value into an empty string.
    ''' MySqlHelper.EscapeString then escapes quote and backslash characters so the value can sit
    ''' inside the single-quoted SQL literals built above.
    ''' </summary>
    Private Function EscapeSql(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
End Class
