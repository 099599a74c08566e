Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports MySql.Data.MySqlClient, VB
Imports VBDBHelper
Imports AjaxControlToolkit
Imports System.Web.UI.WebControls
Imports QCore

''' <summary>
''' Builds one transfer out. Lines are first staged in troutln with an empty transno, keyed by the
''' session's branch and user. btnPost_Click then writes the trOut header, the stockcard rows and
''' the line and osri updates in one database transaction. Session("transNo") picks the mode: empty
''' means a new transfer that can be edited, and a value means a posted transfer shown read-only.
''' Header entries survive the add and delete redirects through the session keys tobrcode, remarks,
''' noofboxes and prfNo.
''' </summary>
Public Class TransferOutFormForRemoval
    Inherits System.Web.UI.Page

    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboBranch As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents AddItemLink As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ModalPopupExtender1 As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtSerialNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtQty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblTotalQty As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNoofBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrfNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents cbe As Global.AjaxControlToolkit.ConfirmButtonExtender
    Protected WithEvents mpe As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents pnlPopup As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnYes As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnMessagePopupTargetButton As Global.System.Web.UI.WebControls.Button
    Protected WithEvents mpeMessagePopup As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents pnlMessageBox As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblMessagePopupHeading As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LinkButton1 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ltrMessagePopupImage As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblMessagePopupText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents cbes As Global.AjaxControlToolkit.ConfirmButtonExtender
    Protected WithEvents mpes As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents pnlPopups As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnYess As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnNos As Global.System.Web.UI.WebControls.Button

    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
    End Enum

    ''' <summary>
    ''' Returns an empty string for non-numeric input. Otherwise it parses the text to Double and
    ''' applies the format string stored in Session("Q_FormatQty"). For example, a session format of
    ''' "{0:N2}" turns "1234.5" into "1,234.50" under an en-US culture.
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim rtnStr As String = ""

        If IsNumeric(iValue) Then
            rtnStr = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return rtnStr
    End Function

    ''' <summary>
    ''' Formats a price with the String.Format pattern held in Session("Q_FormatPrice"), so the
    ''' output depends entirely on that session value.
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim rtnStr As String = ""

        If IsNumeric(iValue) Then
            rtnStr = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return rtnStr
    End Function

    ''' <summary>
    ''' Formats a percentage with the pattern in Session("Q_FormatPercent"). If that pattern
    ''' includes a percent specifier such as "{0:P1}", 0.125 is shown as "12.5 %" or "12.5%",
    ''' depending on culture.
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim rtnStr As String = ""

        If IsNumeric(iValue) Then
            rtnStr = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return rtnStr
    End Function

    ''' <summary>
    ''' Runs in Init, before Load. The login redirect and the master-page labels are therefore
    ''' handled before any branch or line data is queried.
    ''' </summary>
    Private Sub TransferOutFormForRemoval_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Transfer Out Details")
    End Sub

    ''' <summary>
    ''' Loads only on the first GET. Postbacks keep the dropdown items and field values through view
    ''' state. The add and delete handlers redirect to the same URL, which is a fresh GET, so this
    ''' block runs again after them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Lists every branch except the user's own and the one named 'In-Transit', sorted by name. A
    ''' blank first item is added so that ValidateFields can detect "no branch chosen" from an empty
    ''' SelectedValue.
    ''' </summary>
    Sub PopulateBranch()
        Dim bs As New BasePage
        Dim dt As New DataTable

        Dim strSQL As String = ""
        strSQL = "select brCode,brnme from branch where brCode<>'" & Session("brcode") & "' " & _
                 "       and brnme <> 'In-Transit'" & _
                 "Order by brnme "
        dt = bs.GetSQLQuery(strSQL, Session("dbName"))

        cboBranch.Items.Clear()
        cboBranch.Items.Add(New ListItem("", ""))
        For Each r In dt.Rows
            cboBranch.Items.Add(New ListItem(r("brnme"), r("brCode")))
        Next
        ' -1 clears the selection. A DropDownList then renders its first item, which is the blank
        ' entry added above.
        cboBranch.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Discards the unposted transfer by deleting this user's staged lines (empty transno) at the
    ''' current branch. Lines that already carry a transfer number are not matched. The user then
    ''' returns to the list page.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim strSQL As String = ""
        Dim bs As New BasePage

        'delete temporary undone transaction

        strSQL = "Delete from troutln Where transNo='' " & _
                 "       and brCode = '" & Session("brcode") & "'" & _
                 "       and usercd = '" & Session("usercd") & "'"

        bs.RunSQL(strSQL, Session("dbName"))
        Response.Redirect("TransferOutListForm.aspx")
    End Sub

    ''' <summary>
    ''' Sends anonymous users to the login page. Response.Redirect ends the response by default, so
    ''' the label code below runs only when a user is present. It then copies the user, branch,
    ''' department and page title into labels on the master page.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblMaster As New Label
        lblMaster = Page.Master.FindControl("lblName")
        lblMaster.Text = Session("usernm")

        lblMaster = Page.Master.FindControl("lblBranch")
        lblMaster.Text = Session("brnme")

        lblMaster = Page.Master.FindControl("lblDepartment")
        lblMaster.Text = Session("departmentName")

        lblMaster = Page.Master.FindControl("lblModule")
        lblMaster.Text = mTitle
    End Sub

    ''' <summary>
    ''' Chooses the page mode from Session("transNo"). In new mode it clears and enables the fields,
    ''' proposes today's date and a provisional number, and restores header entries saved before the
    ''' last redirect. In posted mode it locks the fields, clears the saved header keys so the next
    ''' new transfer starts blank, and reads the stored header.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            ' The number is only a proposal. btnPost_Click checks it against trOut again and
            ' regenerates it if another post has taken it in the meantime.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"

            ' Must come after ClearFields; otherwise the restored remarks, box count, PRF number
            ' and branch would be wiped.
            GetSession()

            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
        Else
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            lblStatus.Text = "Posted"

            ' ViewData looks up the header by txtTransNo.Text, so the number must be placed in
            ' that box before this call.
            InitializeSession()
            ViewData()

            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
        End If
        ' Runs last because it reads Session("transNo") to decide which lines to show and whether
        ' editing controls appear.
        PopulateItems()
    End Sub

    ''' <summary>
    ''' In new mode it shows this user's staged lines at this branch, those with empty transno and
    ''' lnstatus. In posted mode it shows every line carrying the session's transfer number. Both
    ''' lists show the newest lines first.
    ''' </summary>
    Sub PopulateItems()
        Dim dt As New DataTable
        Dim bs As New BasePage

        Dim strSQL As String = ""
        If Session("transNo") = "" Then
            strSQL = "select serNo, " & _
                     "       itemcd, " & _
                     "       itemnm, " & _
                     "       qty From troutln where transno='' " & _
                     "       and lnstatus='' " & _
                     "       and brcode='" & Session("brcode") & "'" & _
                     "       and usercd='" & Session("usercd") & "' " & _
                     "Order by dtAdded desc "
        Else
            strSQL = "select serNo, " & _
                     "       itemcd, " & _
                     "       itemnm, " & _
                     "       qty From troutln where transno='" & Replace(CStr(Session("transNo")), "'", "''") & "' " & _
                     "Order by dtAdded desc "
        End If

        dt = bs.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

        ' The total is the row count, not the sum of qty. btnAddItem inserts each line with qty 1,
        ' so the two agree for lines added on this page. btnPost_Click stores this label value as
        ' ttlqty.
        lblTotalQty.Text = dt.Rows.Count

        ' Grid column index 4 and the add-item link are shown only while a new transfer is being
        ' edited.
        If Session("transNo") = "" Then
            gvList.Columns(4).Visible = True
            AddItemLink.Visible = True
        Else
            gvList.Columns(4).Visible = False
            AddItemLink.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Reads the trOut header for the number in txtTransNo and fills the branch, date, remarks, box
    ''' count and PRF number from the first row. Setting SelectedValue requires tobrncd to be among
    ''' the items loaded by PopulateBranch.
    ''' </summary>
    Sub ViewData()
        Dim bs As New BasePage
        Dim dt As New DataTable

        Dim strSQL As String = ""

        strSQL = "select " & _
                 "   transno, " & _
                 "   brcode, " & _
                 "   status, " & _
                 "   transDate, " & _
                 "   tobrncd, " & _
                 "   tobrnnm, " & _
                 "   remarks, " & _
                 "   ttlqty, " & _
                 "   nobox, " & _
                 "   prfNo " & _
                 "From trout " & _
                 "Where transno='" & Replace(Trim(txtTransNo.Text), "'", "''") & "'"

        dt = bs.GetSQLQuery(strSQL, Session("dbName"))
        For Each r In dt.Rows
            cboBranch.SelectedValue = r("tobrncd")
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = r("remarks")
            txtNoofBox.Text = r("nobox")
            txtPrfNo.Text = r("prfNo")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header fields and the entry boxes for adding a line. It does not rebind the grid,
    ''' so callers run PopulateItems themselves.
    ''' </summary>
    Public Sub ClearFields()
        txtTransNo.Text = ""
        txtTransDate.Text = ""

        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""

        cboBranch.SelectedIndex = -1
        txtRemarks.Text = ""
        lblTotalQty.Text = "0"
        txtNoofBox.Text = "0"
        lblStatus.Text = ""
        txtPrfNo.Text = ""

    End Sub

    ''' <summary>
    ''' Locks or unlocks the editable header fields. The PRF number can be edited only when enabling
    ''' and only when the session branch is not "000".
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)

        cboBranch.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtNoofBox.Enabled = mEnable
        If mEnable = True Then
            If Session("brcode") = "000" Then
                txtPrfNo.Enabled = False
            Else
                txtPrfNo.Enabled = True
            End If
        Else
            txtPrfNo.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Posts the staged transfer. After validation, the loop confirms the number is still unused in
    ''' trOut. It then runs one transaction that writes the header, records a stockcard entry per
    ''' line, stamps the lines with the number and moves the osri rows. On success the page switches
    ''' to posted mode.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim bs As New BasePage
        If ValidateFields() = True Then
            Dim strSQL As String = ""
            Dim dt As New DataTable
            Dim wHereVar As Boolean = True

            While wHereVar = True
                ' If the number already exists, a fresh one is generated and the check repeats.
                ' For example, if TO-001-000041 was posted by someone else and the branch maximum
                ' is now 41, the next pass tries TO-001-000042.
                strSQL = "Select * From trOut where transNo = '" & Replace(Trim(txtTransNo.Text), "'", "''") & "'"
                dt = bs.GetSQLQuery(strSQL, Session("dbName"))
                If dt.Rows.Count > 0 Then
                    wHereVar = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    ' Ends the loop after this single attempt; a failure below leaves the sub
                    ' through Exit Sub rather than retrying.
                    wHereVar = False

                    'start transaction
                    Dim dbconn As New MySqlConnection
                    Dim dbcomm As New MySqlCommand
                    Dim dbtrn As MySqlTransaction

                    Dim myAdapter As New MySqlDataAdapter
                    Dim mySet As DataSet = New DataSet

                    dbconn = bs.GetConnection(Session("dbName"))

                    dbconn.Open()
                    ' ReadCommitted transaction: the header, stockcard inserts and both updates
                    ' either all commit or all roll back.
                    dbtrn = dbconn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With dbcomm
                        .Connection = dbconn
                        .Transaction = dbtrn
                    End With

                    Try
                        ' All parameters are added once to the shared command and reused by every
                        ' statement below. Statements simply ignore any they don't reference.
                        dbcomm.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                        dbcomm.Parameters.AddWithValue("@brcode", Session("brcode"))
                        dbcomm.Parameters.AddWithValue("@usercd", Session("usercd"))
                        ' CDate parses the displayed date using the current culture, and the value
                        ' is sent to MySQL as yyyy-MM-dd text.
                        dbcomm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                        dbcomm.Parameters.AddWithValue("@tobrncd", cboBranch.SelectedValue)
                        dbcomm.Parameters.AddWithValue("@tobrnnm", cboBranch.SelectedItem.Text)
                        dbcomm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        dbcomm.Parameters.AddWithValue("@ttlqty", CDbl(lblTotalQty.Text))
                        dbcomm.Parameters.AddWithValue("@nobox", CDbl(txtNoofBox.Text))
                        dbcomm.Parameters.AddWithValue("@prfNo", Trim(txtPrfNo.Text))
                        ' Declared without a value; the loop below assigns it for each staged line
                        ' before inserting.
                        dbcomm.Parameters.Add("@serialNo", MySqlDbType.VarChar)

                        ' The header is always written with status 'Posted'. @usercd is not stored
                        ' in trOut.
                        strSQL = "Insert Into trOut ( " & _
                                 " transno, " & _
                                 " brcode, " & _
                                 " status, " & _
                                 " transDate, " & _
                                 " tobrncd, " & _
                                 " tobrnnm, " & _
                                 " remarks, " & _
                                 " ttlqty, " & _
                                 " nobox, " & _
                                 " prfNo " & _
                                 " ) Values ( " & _
                                 " @transno, " & _
                                 " @brcode, " & _
                                 " 'Posted', " & _
                                 " @transDate, " & _
                                 " @tobrncd, " & _
                                 " @tobrnnm, " & _
                                 " @remarks, " & _
                                 " @ttlqty, " & _
                                 " @nobox, " & _
                                 " @prfNo " & _
                                 " ) "
                        dbcomm.CommandText = strSQL
                        dbcomm.CommandType = CommandType.Text
                        dbcomm.ExecuteNonQuery()

                        Dim data As New DataTable
                        ' Reads the staged lines inside the same transaction. The left join to
                        ' osri supplies a status (0 when no osri row matches) and a serial number,
                        ' which falls back to the line's itemcd when there is no match.
                        strSQL = " Select ifnull(o.status,0) as stat, " & _
                                 "        ifnull(o.serialNo, t.itemcd) as serialNo, " & _
                                 "        o.itemcode " & _
                                 " From troutln t " & _
                                 " Left Join osri o on t.itemcd=o.itemcode " & _
                                 " where transno='' " & _
                                 "       and t.lnstatus='' " & _
                                 "       and t.brcode=@brcode" & _
                                 "       and t.usercd=@usercd"

                        dbcomm.CommandText = strSQL
                        ' The 360-second timeout stays on dbcomm for every later statement in this
                        ' transaction.
                        dbcomm.CommandTimeout = 360
                        ' The adapter uses dbcomm as its select command, so the fill shares the
                        ' open connection and transaction.
                        myAdapter = New MySqlDataAdapter(dbcomm)
                        myAdapter.Fill(mySet)

                        data = mySet.Tables(0)

                        ' Writes one stockcard row for each row returned. The serial number is
                        ' written to both the serialNo and itemCode columns.
                        For Each r In data.Rows
                            dbcomm.Parameters("@serialNo").Value = CStr(r("serialNo"))
                            ' An osri status of 1 records the movement as 'TOX'. Any other value,
                            ' including the 0 used for unmatched lines, records it as 'TO'.
                            If r("stat") = 1 Then
                                strSQL = "Insert into stockcard ( " & _
                                         " transno, " & _
                                         " brcode, " & _
                                         " stat, " & _
                                         " serialNo, " & _
                                         " itemCode, " & _
                                         " usercd, " & _
                                         " dateAdded " & _
                                         " ) Values ( " & _
                                         " @transno, " & _
                                         " @brcode, " & _
                                         " 'TOX', " & _
                                         " @serialNo, " & _
                                         " @serialNo, " & _
                                         " @usercd, " & _
                                         " now() " & _
                                         " ) "
                                dbcomm.CommandText = strSQL
                                dbcomm.CommandType = CommandType.Text
                                dbcomm.ExecuteNonQuery()
                            Else
                                strSQL = "Insert into stockcard ( " & _
                                         " transno, " & _
                                         " brcode, " & _
                                         " stat, " & _
                                         " serialNo, " & _
                                         " itemCode, " & _
                                         " usercd, " & _
                                         " dateAdded " & _
                                         " ) Values ( " & _
                                         " @transno, " & _
                                         " @brcode, " & _
                                         " 'TO', " & _
                                         " @serialNo, " & _
                                         " @serialNo, " & _
                                         " @usercd, " & _
                                         " now() " & _
                                         " ) "
                                dbcomm.CommandText = strSQL
                                dbcomm.CommandType = CommandType.Text
                                dbcomm.ExecuteNonQuery()
                            End If
                        Next

                        ' Must run after the read above, because both select the lines by empty
                        ' transno. It must also run before the osri update, which finds its rows
                        ' through ln.transNo = @transno.
                        strSQL = "Update troutln set " & _
                                 "   transno=@transno, " & _
                                 "   lnstatus='In-transit' " & _
                                 "where transno='' " & _
                                 "       and lnstatus='' " & _
                                 "       and brcode=@brcode" & _
                                 "       and usercd=@usercd"
                        dbcomm.CommandText = strSQL
                        dbcomm.CommandType = CommandType.Text
                        dbcomm.ExecuteNonQuery()

                        ' When the session branch is "000", or the destination is "998", the osri
                        ' rows take the destination branch code. In every other case they are set
                        ' to '999'. The WHERE clause on the joined line table means only osri rows
                        ' that match a line of this transfer change.
                        If Session("brcode") = "000" Then
                            strSQL = "Update Osri O" & _
                                     " Left Join troutln  ln on O.itemcode=ln.itemcd" & _
                                     " set " & _
                                     "   O.brcode =@tobrncd" & _
                                     " where ln.transNo = @transno "
                        Else
                            If cboBranch.SelectedValue = "998" Then
                                strSQL = "Update Osri O" & _
                                         " Left Join troutln  ln on O.itemcode=ln.itemcd" & _
                                         " set " & _
                                         "   O.brcode =@tobrncd" & _
                                         " where ln.transNo = @transno "
                            Else
                                strSQL = "Update Osri O" & _
                                         " Left Join troutln  ln on O.itemcode=ln.itemcd" & _
                                         " set " & _
                                         "   O.brcode ='999'" & _
                                         " where ln.transNo = @transno "
                            End If
                        End If
                        dbcomm.CommandText = strSQL
                        dbcomm.CommandType = CommandType.Text
                        dbcomm.ExecuteNonQuery()

                        ' Commit comes before releasing the command and connection. The catch
                        ' branch releases the same objects after a rollback.
                        dbtrn.Commit()

                        myAdapter.Dispose()
                        dbcomm.Dispose()
                        dbconn.Close()
                    Catch ex As Exception
                        ' Rollback undoes the header, stockcard and update statements, so the
                        ' lines stay staged with an empty transno and can be posted again. Exit
                        ' Sub keeps the page in new mode.
                        dbtrn.Rollback()

                        myAdapter.Dispose()
                        dbcomm.Dispose()
                        dbconn.Close()

                        ShowPopupMessage("The transfer could not be posted. Please try again.", "Not Saved!", PopupMessageType.Error)
                        Exit Sub
                    End Try
                    'end of transaction

                End If
            End While

            ' Recording the number puts later loads of the page into posted mode. The steps below
            ' mirror the posted branch of LoadData.
            Session("transNo") = txtTransNo.Text

            EnableFields(False)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            lblStatus.Text = "Posted"

            InitializeSession()
            ViewData()

            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True

            PopulateItems()
            ShowPopupMessage("Record Successfully Saved!", "Saved!")
        End If
    End Sub

    ''' <summary>
    ''' Requires a destination branch, a numeric box count and at least one line. Each failure shows
    ''' its own popup and returns False, so btnPost_Click does nothing further.
    ''' </summary>
    Function ValidateFields() As Boolean
        If cboBranch.SelectedValue = "" Then
            ShowPopupMessage("Please select a branch.", "No Entry!")
            Return False
        End If

        If IsNumeric(txtNoofBox.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value in the no of box.", "Invalid Entry!")
            Return False
        End If

        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim bs As New BasePage

        ' The line lookup uses staged lines for this user and branch in new mode, or the lines of
        ' the session's transfer number otherwise.
        If Session("transNo") = "" Then
            strSQL = "select serNo, " & _
                     "       itemcd, " & _
                     "       itemnm, " & _
                     "       fromWarehouse, " & _
                     "       docref, " & _
                     "       qty From troutln where transno='' " & _
                     "       and brcode='" & Session("brcode") & "'" & _
                     "       and usercd='" & Session("usercd") & "'"
        Else
            strSQL = "select serNo, " & _
                     "       itemcd, " & _
                     "       itemnm, " & _
                     "       fromWarehouse, " & _
                     "       docref, " & _
                     "       qty From troutln where transno='" & Replace(CStr(Session("transNo")), "'", "''") & "' "
        End If

        dt = bs.GetSQLQuery(strSQL, Session("dbName"))

        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Takes the largest numeric value of the last six characters of this branch's trOut numbers,
    ''' adds one and zero-pads it. For branch "001" with maximum 41, the result is TO-001-000042.
    ''' With no rows, ifnull yields 0 and the result is TO-001-000001. Nothing is reserved, so two
    ''' users can be handed the same proposal.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim r As Long = 0
        Dim bs As New BasePage

        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM trOut " & _
                 "where brcode='" & Session("brcode") & "'"
        dt = bs.GetSQLQuery(strSQL, Session("dbName"))
        For Each dr In dt.Rows
            r = dr("MaxTrans")
            Exit For
        Next
        Return "TO-" & Session("brcode") & "-" & (r + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Stages one line from the serial number box, which fills both serno and itemcd, with qty 1,
    ''' empty lnstatus and the session branch as warehouse. A serial already staged by this user at
    ''' this branch is silently skipped.
    ''' </summary>
    Protected Sub btnAddItem_Click(sender As Object, e As EventArgs) Handles btnAddItem.Click
        Dim strSQL As String = ""
        Dim bs As New BasePage
        Dim dt As New DataTable

        strSQL = "Select * from troutln where transno='' " & _
                 "       and brcode='" & Session("brcode") & "' " & _
                 "       and usercd='" & Session("usercd") & "' " & _
                 "       and itemcd='" & Replace(Trim(txtSerialNo.Text), "'", "''") & "' "
        dt = bs.GetSQLQuery(strSQL, Session("dbName"))
        If dt.Rows.Count = 0 Then
            strSQL = "Insert Into troutln ( " & _
                     " transno, " & _
                     " brcode, " & _
                     " usercd, " & _
                     " serno, " & _
                     " itemcd, " & _
                     " itemnm, " & _
                     " qty, " & _
                     " lnstatus, " & _
                     " wrhse, " & _
                     " dtAdded " & _
                     " ) Values ( " & _
                     " '', " & _
                     " '" & Session("brcode") & "', " & _
                     " '" & Session("usercd") & "', " & _
                     " '" & Replace(Trim(txtSerialNo.Text), "'", "''") & "', " & _
                     " '" & Replace(Trim(txtSerialNo.Text), "'", "''") & "', " & _
                     " '" & Replace(Trim(txtDescription.Text), "'", "''") & "', " & _
                     " '1', " & _
                     " '', " & _
                     " '" & Session("brcode") & "', " & _
                     " now() " & _
                     " ) "
            bs.RunSQL(strSQL, Session("dbName"))
        End If
        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""
        ' Header entries are saved before the redirect so GetSession can restore them on the
        ' following GET; the redirect itself discards all view state.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("TransferOutListForm.aspx")
    End Sub

    ''' <summary>
    ''' Removes one line identified by the clicked LinkButton's CommandArgument, matched as itemcd
    ''' under the current transfer number (empty in new mode) and the current user. TryCast gives
    ''' Nothing for any other sender, and reading CommandArgument would then throw. The header is
    ''' saved and the page reloaded, as in btnAddItem_Click.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim strSQL As String = ""
        Dim bs As New BasePage
        Dim mUs As String = TryCast(sender, LinkButton).CommandArgument

        strSQL = "Delete From troutln Where itemcd='" & Replace(Trim(mUs), "'", "''") & "' " & _
                 "      and transno='" & Replace(CStr(Session("transNo")), "'", "''") & "'" & _
                 "      and usercd = '" & Session("usercd") & "' "
        bs.RunSQL(strSQL, Session("dbName"))
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Sets the heading and text of the shared message panel and opens its modal extender on this
    ''' response.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message
        mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' Switches to a new transfer without a redirect. Session("transNo") is cleared first so
    ''' PopulateItems shows any lines this user still has staged, and InitializeSession blanks the
    ''' saved header values.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()


        ClearFields()
        PopulateItems()
        EnableFields(True)

        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
    End Sub

    ''' <summary>
    ''' Blanks the four header keys so GetSession restores nothing into the next new transfer.
    ''' </summary>
    Sub InitializeSession()
        Session("tobrcode") = ""
        Session("remarks") = ""
        Session("noofboxes") = ""
        Session("prfNo") = ""
    End Sub

    ''' <summary>
    ''' An empty saved branch clears the selection. A saved code must be one of the items
    ''' PopulateBranch loaded earlier in Page_Load, or setting SelectedValue fails.
    ''' </summary>
    Sub GetSession()
        If Session("tobrcode") = "" Then
            cboBranch.SelectedIndex = -1
        Else
            cboBranch.SelectedValue = Session("tobrcode")
        End If
        txtRemarks.Text = Session("remarks")
        txtNoofBox.Text = Session("noofboxes")
        txtPrfNo.Text = Session("prfNo")

    End Sub

    ''' <summary>
    ''' Stores the current header entries, trimmed, under the keys that GetSession reads back.
    ''' </summary>
    Sub SaveSession()
        Session("tobrcode") = cboBranch.SelectedValue
        Session("remarks") = Trim(txtRemarks.Text)
        Session("noofboxes") = Trim(txtNoofBox.Text)
        Session("prfNo") = Trim(txtPrfNo.Text)
    End Sub

    ''' <summary>
    ''' Page method callable from client script with session access. It stores the same four header
    ''' keys without a postback; the branch code and remarks are trimmed, and the box count and PRF
    ''' number are kept as sent. It always returns "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(tobrcode As String, remarks As String, noofboxes As String, prfNo As String) As String
        HttpContext.Current.Session("tobrcode") = Trim(tobrcode)
        HttpContext.Current.Session("remarks") = Trim(remarks)
        HttpContext.Current.Session("noofboxes") = noofboxes
        HttpContext.Current.Session("prfNo") = prfNo
        Return "Saved"
    End Function

End Class
