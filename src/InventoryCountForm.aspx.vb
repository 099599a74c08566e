' Manages a branch's inventory count. The page fills a branch dropdown, then reads the newest
' InvCount row for the selected branch to set a status label and decide which buttons show. It can
' start a new ON-GOING count under a generated transaction number, and it passes the selected
' branch to the detail and report pages through session. Every query runs against the database
' named by Session("dbName"). Header labels and number formats also come from session values.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class InventoryCountForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Only numeric strings are formatted, using the session quantity format. For example, "12.5"
    ''' becomes 12.5 before formatting. Any other input returns an empty string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim returnString As String = ""
        If IsNumeric(iValue) Then
            returnString = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        Else
        End If
        Return returnString
    End Function
    ''' <summary>
    ''' Formats the price with the format string stored in Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim returnString As String = ""
        If IsNumeric(iValue) Then
            returnString = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        Else
        End If
        Return returnString
    End Function

    ''' <summary>
    ''' Formats the percentage with the format string stored in Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim returnString As String = ""
        If IsNumeric(iValue) Then
            returnString = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        Else
        End If
        Return returnString
    End Function

    Private Sub InventoryCountForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Count")
    End Sub

    ''' <summary>
    ''' Without a usercd session value the user is sent to the login page. Otherwise the master page
    ''' header labels show the user, branch, department and the given module title.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        'Main Title
        lbl = Me.Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Me.Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Me.Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Me.Page.Master.FindControl("lblModule")
        lbl.Text = mTitle


    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The dropdown must be filled first, because the status check reads
            ' cboBranch.SelectedValue. On first load that is the first list item, Head Office.
            PopulateBranch()
            CheckBranchInventoryStatus()
        End If
    End Sub

    Sub PopulateBranch()
        Dim bp As New BasePage
        Dim SQL As String = ""
        Dim dt As New DataTable
        ' A Head Office row with code '000' is unioned with all rows of Type 'Branch'. The CASE
        ' ordering keeps '000' at the top and sorts the rest by name.
        SQL = "(select '000' as brCode, 'Head Office' as brnme) " &
                "Union ( select brCode,brnme from branch where /*brCode<>'" & Session("brcode") & "' " &
                "       and*/ Type='Branch' " &
                    ") Order by case when brCode='000' then 0 else 1 end, brnme "
        dt = bp.GetSQLQuery(SQL, Session("dbName"))

        cboBranch.Items.Clear()
        For Each lrow In dt.Rows
            ' Each list item shows the branch name and carries the branch code as its value.
            cboBranch.Items.Add(New ListItem(lrow("brnme"), lrow("brCode")))
        Next


    End Sub

    Protected Sub cboBranch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboBranch.SelectedIndexChanged
        CheckBranchInventoryStatus()
    End Sub

    Sub CheckBranchInventoryStatus()
        Dim dt As New DataTable
        Dim SQL As String = ""
        Dim bp As New BasePage
        ' Rows come newest first by transDate. Only the first row is examined, because the loop
        ' exits after one pass.
        SQL = "select * From InvCount where brCode='" & MySqlHelper.EscapeString(cboBranch.SelectedValue) & "' " &
            "Order By transDate desc"
        dt = bp.GetSQLQuery(SQL, Session("dbName"))
        If dt.Rows.Count > 0 Then
            For Each lRow In dt.Rows
                ' A status other than ON-GOING or POSTED leaves the label and buttons as they
                ' were.
                If Trim(lRow("status")) = "ON-GOING" Then
                    lblStatus.Text = "ON-GOING"
                    ' While a count is ON-GOING, no new count can be started, but items can be
                    ' added and the count posted.
                    btnAddNew.Visible = False
                    btnPost.Visible = True
                    btnAddItem.Visible = True
                ElseIf Trim(lRow("status")) = "POSTED" Then
                    ' Shows the posting date as an abbreviated month, a two-digit day and a
                    ' four-digit year after the word POSTED.
                    lblStatus.Text = "POSTED (" & Format(CDate(lRow("transDate")), "MMM dd, yyyy") & ")"
                    btnAddNew.Visible = True
                    btnPost.Visible = True
                    btnAddItem.Visible = False
                End If
                Exit For
            Next
        Else
            ' A branch with no InvCount rows can only start a new count.
            lblStatus.Text = "No Inventory Count Transaction Record Found for this Branch."
            btnAddNew.Visible = True
            btnPost.Visible = False
            btnAddItem.Visible = False
        End If


    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        StartInventoryCount()
        ' Refreshing the status after the insert hides the Add New button once the ON-GOING row
        ' exists.
        CheckBranchInventoryStatus()

    End Sub
    Sub StartInventoryCount()
        Dim bp As New BasePage
        Dim sqlStmt As String = ""
        Dim dt As New DataTable
        Dim hasTheSameSeries As Boolean = True
        Dim transNo As String = GenerateNewTransNo()
        ' Keeps generating numbers while one already exists in InvCount. The loop ends after the
        ' first unused number is found.
        Do While hasTheSameSeries
            sqlStmt = "Select * From InvCount where transNo = '" & MySqlHelper.EscapeString(Trim(transNo)) & "'"
            dt = bp.GetSQLQuery(sqlStmt, Session("dbName"))
            If dt.Rows.Count > 0 Then
                hasTheSameSeries = True
                transNo = GenerateNewTransNo()
            Else
                hasTheSameSeries = False
                Dim conn As New MySqlConnection
                Dim cmd As New MySqlCommand
                Dim trans As MySqlTransaction
                Dim da As New MySqlDataAdapter
                Dim ds As New DataSet

                conn = bp.GetConnection(Session("dbName"))
                conn.Open()
                ' The insert runs inside a ReadCommitted transaction. On any exception it is
                ' rolled back and the exception is caught. The loop still ends, because
                ' hasTheSameSeries is already False.
                trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                With cmd
                    .Connection = conn
                    .Transaction = trans
                End With
                Try
                    'START: Portal Transaction Table
                    sqlStmt = "Insert Into InvCount ( " &
                              "transno,  " &
                              "brcode,  " &
                              "status,  " &
                              "transDate,  " &
                              "remarks,  " &
                              "ttlqty  " &
                              ") Values (  " &
                              "@transno,  " &
                              "@brcode,  " &
                              "'ON-GOING',  " &
                              "now(),  " &
                              "'',  " &
                              "'0'  " &
                              ") "
                    With cmd
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        .Parameters.AddWithValue("@transno", transNo)
                        .Parameters.AddWithValue("@brcode", cboBranch.SelectedValue)
                        .ExecuteNonQuery()
                    End With
                    'END: Portal Transaction Table
                    trans.Commit()
                    da.Dispose()
                    cmd.Dispose()
                    conn.Close()

                Catch ex As Exception
                    trans.Rollback()
                    da.Dispose()
                    cmd.Dispose()
                    conn.Close()
                End Try

            End If
        Loop
    End Sub
    Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim SQL As String = ""
        Dim MaxTrans As Long = 0
        Dim bp As New BasePage
        ' Takes the last six characters of each transNo for the branch, casts them to unsigned and
        ' keeps the maximum. A branch with no rows gets 0.
        SQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM InvCount where brcode='" & MySqlHelper.EscapeString(cboBranch.SelectedValue) & "'"
        dt = bp.GetSQLQuery(SQL, Session("dbName"))
        For Each lRow In dt.Rows
            MaxTrans = lRow("MaxTrans")
            Exit For
        Next
        ' For example, branch '001' with a maximum of 41 yields "IC-001-000042".
        Return "IC-" & Me.cboBranch.SelectedValue & "-" & (MaxTrans + 1).ToString.PadLeft(6, "0"c)
    End Function

    Protected Sub btnAddItem_Click(sender As Object, e As EventArgs) Handles btnAddItem.Click
        ' The details page reads the branch code from Session("invBranchCode").
        Session("invBranchCode") = cboBranch.SelectedValue
        Response.Redirect("InventoryCountDetailsForm.aspx")

    End Sub

    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Session("invBranchCode") = cboBranch.SelectedValue
        ' The report page receives both the branch code and the displayed branch name through
        ' session.
        Session("invBranchName") = cboBranch.SelectedItem.Text
        Response.Redirect("InventoryCountInitialReportForm.aspx")
    End Sub
End Class
