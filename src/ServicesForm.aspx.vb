Imports MySql.Data.MySqlClient
Imports System.Data.Common
Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
''' <summary>
''' Lets a signed-in user open a service record for a returned serial-numbered item, look up that
''' item and its latest sale invoice, save the record, and then log assessment, transfer, release
''' and receipt tasks against it. Session state carries the open record's number (transNo) and the
''' chosen return item between requests: LoadData reads them on each first load, btnAddItem_Click
''' and SaveSessionWeb write the item details, and InitializeSession clears them. Every query is
''' built as text, with each value passed through SqlText, and each task handler inserts a
''' servicetask row and updates the service header in one MySQL transaction. Task handlers end by
''' redirecting to the same URL, so the page reloads from the database.
''' </summary>
Public Class ServicesForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs at Init, before Load, so the login redirect in InitiatePageDisplay happens before
    ''' Page_Load touches the database.
    ''' </summary>
    Private Sub ServicesForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Service Details")
    End Sub
    ''' <summary>
    ''' Fills the master page's header labels from session values and toggles its navigation links.
    ''' An empty mTitle shows change-password and logout and hides the main-menu link. Any other
    ''' title does the reverse, so this page, which passes "Service Details", shows only the
    ''' main-menu link.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect with one argument ends the response, so nothing below runs for a
        ' visitor without a user code in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim mLabel As New Label
        ' FindControl returns Nothing when the master page has no control with that ID, and
        ' setting Text on it would then throw, so every ID used here must exist on the master.
        mLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = CStr(Session("usernm"))

        mLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = CStr(Session("brnme"))

        mLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = CStr(Session("departmentName"))

        mLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle

        Dim mLinkbutton As New LinkButton
        If mTitle = "" Then
            mLinkbutton = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            mLinkbutton.Visible = False

            mLinkbutton = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            mLinkbutton.Visible = True

            mLinkbutton = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            mLinkbutton.Visible = True
        Else
            mLinkbutton = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            mLinkbutton.Visible = True

            mLinkbutton = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            mLinkbutton.Visible = False

            mLinkbutton = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            mLinkbutton.Visible = False

        End If
    End Sub

    ''' <summary>
    ''' Page data is built only on the first GET. On postbacks the controls keep their values
    ''' through view state, and reloading here would overwrite what the user typed. The task
    ''' handlers rely on this by redirecting back to the same URL, which arrives as a fresh GET.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Chooses between a new-record screen and a read-only view of a saved record by the session
    ''' transNo, then binds the task grid. A missing or empty transNo means a new record. Any other
    ''' value is taken as a saved record number and looked up by ViewData.
    ''' </summary>
    Public Sub LoadData()
        If Session("transNo") = "" Then
            ''initialize new page
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            ' The number depends on the session branch code; see GenerateNewTransNo.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"

            ' The serial is restored here on its own because GetSession restores only the other
            ' return-item keys.
            txtRtnSerialNo.Text = CStr(Session("rtnSerialNo"))
            GetSession()

            EnableDisableReturnFields(False)

            'control button visibility
            btnPost.Visible = True
            ' A new record can only be posted or cancelled. Printing and the four task actions
            ' need a saved record.
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            btnAssess.Visible = False
            btnTransfer.Visible = False
            btnRelease.Visible = False
            btnReceived.Visible = False
        Else 'created record
            ' Opening a saved record discards any return item left in session, so a later new
            ' record starts without it.
            Session("rtnSerialNo") = ""
            InitializeSession()
            EnableFields(False)
            EnableDisableReturnFields(False)
            ' The number comes from session, not from the form, because this branch runs on a
            ' fresh GET, often after a redirect.
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            txtRtnSerialNo.Enabled = False
            ' ViewData overwrites the fields and sets lblStatus from the stored status, and the
            ' button block below reads that status.
            ViewData()


            'control button visibility
            AddItemLink.Visible = False
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
            ' Task buttons appear only while the header status is exactly "Saved".
            ' btnReleaseOK_Click sets it to "Posted", after which a reload hides them.
            If lblStatus.Text = "Saved" Then
                btnAssess.Visible = True
                btnTransfer.Visible = True
                btnRelease.Visible = True
                btnReceived.Visible = True
            Else
                btnAssess.Visible = False
                btnTransfer.Visible = False
                btnRelease.Visible = False
                btnReceived.Visible = False
            End If
        End If

        'Populate Items
        PopulateItems()

    End Sub
    ''' <summary>
    ''' Deletes the header and any tasks for the number in txtTransNo within the session branch,
    ''' then clears the return-item session keys and returns to the list. The two deletes run as
    ''' separate RunSQL calls, not in one transaction. For a new record that was never posted there
    ''' may be nothing to delete.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As System.EventArgs) Handles btnCancel.Click

        Dim mSQL As String = ""
        Dim mBasePage As New BasePage

        mSQL = "Delete from Service " & _
            "Where transNo='" & SqlText(txtTransNo.Text) & "'   " & _
            " and brCode = '" & SqlText(Session("brcode")) & "'"
        mBasePage.RunSQL(mSQL, Session("dbName"))

        mSQL = "Delete from serviceTask " & _
            "Where transNo='" & SqlText(txtTransNo.Text) & "'   " & _
            " and brCode = '" & SqlText(Session("brcode")) & "'"
        mBasePage.RunSQL(mSQL, Session("dbName"))

        Session("rtnSerialNo") = ""
        InitializeSession()
        Response.Redirect("ServicesListForm.aspx")

    End Sub
    ''' <summary>
    ''' Binds gvList to the task rows of the open record, newest first by dtAdded, and seeds the
    ''' next task number into the number box of every task dialog.
    ''' </summary>
    Public Sub PopulateItems()
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        ' A new record has no number yet, so this branch shows tasks of the session branch whose
        ' transno is blank. A saved record shows its own tasks from any branch, since that query
        ' has no brcode filter.
        If Session("transNo") = "" Then
            mSQL = "select stat, " & _
                "       taskNo, " & _
                "       date_format(taskDate,'%m/%d/%Y') as taskDate, " & _
                "       taskOwner, " & _
                "       taskNote From serviceTask where transno='' " & _
                "       and brcode='" & SqlText(Session("brcode")) & "'" &
                "Order by dtAdded Desc"

        Else
            mSQL = "select stat, " & _
                   "       taskNo, " & _
                   "       date_format(taskDate,'%m/%d/%Y') as taskDate, " & _
                   "       taskOwner, " & _
                   "       taskNote From serviceTask where transno='" & SqlText(Session("transNo")) & "' " &
                   "Order by dtAdded Desc"
        End If
        mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        gvList.DataSource = mDataTable
        gvList.DataBind()

        'initiatlize taskNo
        txtTaskNo.Text = GenerateNewTaskNo()
        ' All four dialogs start with the same candidate number. GenerateNewTaskNo reads
        ' txtTransNo.Text, so callers must set the transaction number before calling this method.
        txtAssessTaskNo.Text = txtTaskNo.Text
        txtTransferTaskNo.Text = txtTaskNo.Text
        txtReceivedTaskNo.Text = txtTaskNo.Text
        txtReleaseTaskNo.Text = txtTaskNo.Text

    End Sub

    ''' <summary>
    ''' Loads the service header whose transno equals the trimmed txtTransNo and copies its first
    ''' row into the form. When no row matches, every field keeps its current value. The lookup has
    ''' no branch filter, so the number alone identifies the record.
    ''' </summary>
    Public Sub ViewData()
        Dim mBasePage As New BasePage
        Dim mDataTable As New DataTable
        Dim mdatatableFields As New DataTable
        Dim mSQL As String = ""

        mSQL = "select " & _
            " transno, " & _
        " brcode, " & _
        " `status`, " & _
        " transDate, " & _
        " hserno, " & _
        " hitemcd, " & _
        " hitemnm, " & _
        " rtransno, " & _
        " rinvno, " & _
        " rorno, " & _
        " rDate, " & _
        " rcustno, " & _
        " rcustname, " & _
        " rplan, " & _
        " rsimcard, " & _
        " remarks, " & _
        " name, " & _
        " address, " & _
        " telno, " & _
        " email " & _
        "From service " & _
        "Where transno='" & SqlText(Trim(txtTransNo.Text)) & "'"

        mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        ' Dates are stored as SQL dates and shown as MM/dd/yyyy, the same text format that
        ' btnPost_Click parses back with CDate.
        For Each item In mDataTable.Rows
            txtTransDate.Text = Format(CDate(item("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = item("remarks")

            'return item
            txtRtnSerialNo.Text = item("hserno")
            txtRtnCode.Text = item("hitemcd")
            txtRtnDescription.Text = item("hitemnm")
            lblTransDate.Text = Format(CDate(item("rDate")), "MM/dd/yyyy")
            lblTransNo.Text = Trim(item("rtransNo"))
            lblInvNo.Text = Trim(item("rinvNo"))
            lblOrNo.Text = Trim(item("rorNo"))
            lblCustCode.Text = Trim(item("rcustNo"))
            lblCustName.Text = Trim(item("rcustname"))
            lblPlan.Text = Trim(item("rplan"))
            lblSimCard.Text = Trim(item("rsimcard"))
            ' lblStatus takes the header's status column, not lastStatus. It therefore stays
            ' "Saved" through assess, transfer and receive, and changes only when release sets
            ' "Posted".
            lblStatus.Text = Trim(item("status"))

            'contact information
            txtContactName.Text = Trim(item("name"))
            txtContactAddress.Text = Trim(item("address"))
            txtContactTelNo.Text = Trim(item("telno"))
            txtContactEmail.Text = Trim(item("email"))
            Exit For
        Next


    End Sub
    ''' <summary>
    ''' Blanks every header, return-item and contact field but leaves session untouched, which lets
    ''' LoadData refill the return item afterwards.
    ''' </summary>
    Public Sub ClearFields()
        txtTransNo.Text = ""
        txtTransDate.Text = ""

        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""
        txtRemarks.Text = ""
        lblStatus.Text = ""

        txtRtnSerialNo.Text = ""
        txtRtnCode.Text = ""
        txtRtnDescription.Text = ""
        lblTransDate.Text = ""
        lblTransNo.Text = ""
        lblInvNo.Text = ""
        lblOrNo.Text = ""
        lblCustCode.Text = ""
        lblCustName.Text = ""
        lblPlan.Text = ""
        lblSimCard.Text = ""

        'contact info
        txtContactName.Text = ""
        txtContactAddress.Text = ""
        txtContactTelNo.Text = ""
        txtContactEmail.Text = ""
      
    End Sub
    ''' <summary>
    ''' Toggles only the user-editable remarks and contact boxes. Callers switch the number and date
    ''' boxes separately.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtRemarks.Enabled = mEnable
        txtContactName.Enabled = mEnable
        txtContactAddress.Enabled = mEnable
        txtContactTelNo.Enabled = mEnable
        txtContactEmail.Enabled = mEnable
    End Sub
    ''' <summary>
    ''' Switches the invoice detail labels together; every call in this form passes False.
    ''' </summary>
    Public Sub EnableDisableReturnFields(ByVal mEnable As Boolean)

        lblTransDate.Enabled = mEnable
        lblTransNo.Enabled = mEnable
        lblInvNo.Enabled = mEnable
        lblOrNo.Enabled = mEnable
        lblCustCode.Enabled = mEnable
        lblCustName.Enabled = mEnable
        lblPlan.Enabled = mEnable
        lblSimCard.Enabled = mEnable

    End Sub
    ''' <summary>
    ''' Saves a new service header from the form. It validates first, then looks for a header that
    ''' already uses the current number and, while one exists, takes a fresh number and checks
    ''' again. Once the number is free, it inserts the row with status and lastStatus "Saved" inside
    ''' a transaction. On success the session transNo switches the page to saved mode. On failure a
    ''' popup reports it and the page stays in new mode.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As System.EventArgs) Handles btnPost.Click

        If Not ValidateFields() Then
            Exit Sub
        End If

        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        Dim mLoop As Boolean = True
        While mLoop 'dito parin magloloop para full proof yung pag avoid sa same transno
            ' The lookup is not limited to the branch. Each pass rereads the branch maximum, so a
            ' number taken by a concurrent save since the page loaded is replaced by the next one.
            mSQL = "Select * From service where transNo = '" & SqlText(Trim(txtTransNo.Text)) & "'"
            mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))
            If mDataTable.Rows.Count > 0 Then
                mLoop = True
                txtTransNo.Text = GenerateNewTransNo()
            Else
                mLoop = False
                'implement transaction
                Dim myConn As New MySqlConnection
                Dim myCmd As New MySqlCommand
                Dim myTrans As MySqlTransaction
                Dim myAdapter As New MySqlDataAdapter
                Dim myData As New DataSet

                ' GetConnection returns an unopened connection for the session database. The
                ' ReadCommitted transaction covers this single insert.
                myConn = mBasePage.GetConnection(Session("dbName"))
                myConn.Open()
                myTrans = myConn.BeginTransaction(IsolationLevel.ReadCommitted)
                With myCmd
                    .Connection = myConn
                    .Transaction = myTrans
                End With
                Try

                    ' Both dates go through CDate and out as yyyy-MM-dd for MySQL. lblTransDate is
                    ' blank when no invoice was found, so CDate throws here. Because that happens
                    ' inside the Try, the insert is skipped, rolled back and reported as not
                    ' saved. brcode stores the branch code while lastBranch stores the branch name
                    ' (brnme).
                    mSQL = "Insert Into service ( " & _
                            " transno, " & _
                            " brcode, " & _
                            " `status`, " & _
                            " transDate, " & _
                            " hserno, " & _
                            " hitemcd, " & _
                            " hitemnm, " & _
                            " rtransno, " & _
                            " rinvno, " & _
                            " rorno, " & _
                            " rDate, " & _
                            " rcustno, " & _
                            " rcustname, " & _
                            " rplan, " & _
                            " rsimcard, " & _
                            " remarks, " & _
                            " name, " & _
                            " address, " & _
                            " telno, " & _
                            " email, " & _
                            " lastBranch, " & _
                            " lastStatus, " & _
                            " dtAdded, " & _
                            " usercd, " & _
                            " dtlastModified, " & _
                            " lastModifiedBy " & _
                             " ) Values ( " & _
                             " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                             " '" & SqlText(Session("brcode")) & "', " & _
                              " 'Saved', " & _
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                            " '" & SqlText(Trim(txtRtnSerialNo.Text)) & "', " & _
                            " '" & SqlText(Trim(txtRtnCode.Text)) & "', " & _
                            " '" & SqlText(Trim(txtRtnDescription.Text)) & "', " & _
                            " '" & SqlText(Trim(lblTransNo.Text)) & "', " & _
                            " '" & SqlText(Trim(lblInvNo.Text)) & "', " & _
                            " '" & SqlText(Trim(lblOrNo.Text)) & "', " & _
                            " '" & Format(CDate(lblTransDate.Text), "yyyy-MM-dd") & "', " & _
                            " '" & SqlText(Trim(lblCustCode.Text)) & "', " & _
                            " '" & SqlText(Trim(lblCustName.Text)) & "', " & _
                            " '" & SqlText(Trim(lblPlan.Text)) & "', " & _
                            " '" & SqlText(Trim(lblSimCard.Text)) & "', " & _
                            " '" & SqlText(Trim(txtRemarks.Text)) & "', " & _
                            " '" & SqlText(Trim(txtContactName.Text)) & "', " & _
                            " '" & SqlText(Trim(txtContactAddress.Text)) & "', " & _
                            " '" & SqlText(Trim(txtContactTelNo.Text)) & "', " & _
                            " '" & SqlText(Trim(txtContactEmail.Text)) & "', " & _
                             " '" & SqlText(Session("brnme")) & "', " & _
                              " 'Saved', " & _
                            " now(), " & _
                            " '" & SqlText(Session("usercd")) & "', " & _
                            " now(), " & _
                            " '" & SqlText(Session("usercd")) & "' " & _
                             " ) "
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    myTrans.Commit()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()

                Catch ex As Exception
                    ' Returning from the Catch leaves the page in new mode with the entered values
                    ' intact, so the user can correct them and post again.
                    myTrans.Rollback()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                    ShowPopupMessage("Record was not saved. Please check the details and try again.", "Not Saved!", PopupMessageType.Error)
                    Return
                End Try
            End If
        End While
        ' Clears the return-item session keys after a successful save so the next new record does
        ' not inherit them.
        InitializeSession()

        ' Setting the session number is what makes later first loads of this page open the record
        ' in saved mode through LoadData.
        Session("transNo") = txtTransNo.Text
        EnableFields(False)
        txtTransNo.Enabled = False
        txtTransDate.Enabled = False
        lblStatus.Text = "Saved"
        ' ViewData rereads the row just inserted, so the form shows what was stored, with trimmed
        ' values and reformatted dates.
        ViewData()


        btnPost.Visible = False
        btnCancel.Visible = False
        btnAssess.Visible = True
        btnTransfer.Visible = True
        btnRelease.Visible = True
        btnReceived.Visible = True

        ShowPopupMessage("Record Successfully Saved! You can now enter the assessment", "Saved!", PopupMessageType.Message)

    End Sub
    ''' <summary>
    ''' Fills the shared message dialog and opens it through mpeMessagePopup when this response
    ''' renders.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message
        mpeMessagePopup.Show()
    End Sub
    ''' <summary>
    ''' Resets the page to a blank new record without a redirect. PopulateItems runs while
    ''' txtTransNo still holds the previous number, so the task numbers it sets are recomputed below
    ''' once the new transaction number exists.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As System.EventArgs) Handles btnAddNew.Click

        ' Clearing the session number makes PopulateItems, and any later load, treat the page as a
        ' new record.
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()

        ClearFields()
        EnableFields(True)

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()

        ' LoadData hid the item-picker link in saved mode, and a new record needs it again.
        AddItemLink.Visible = True

        txtTaskNo.Text = GenerateNewTaskNo()
        txtAssessTaskNo.Text = txtTaskNo.Text
        txtTransferTaskNo.Text = txtTaskNo.Text
        txtReceivedTaskNo.Text = txtTaskNo.Text
        txtReleaseTaskNo.Text = txtTaskNo.Text

        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        btnAssess.Visible = False
        btnTransfer.Visible = False
        btnRelease.Visible = False
        btnReceived.Visible = False


    End Sub
    ''' <summary>
    ''' The only rule enforced is a non-blank return serial number. Invoice details and contact
    ''' fields are not checked here, so a missing invoice date shows up later as a failed insert in
    ''' btnPost_Click.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtRtnSerialNo.Text) = "" Then
            ShowPopupMessage("Please enter a valid serial number to be change.", "No Item!", PopupMessageType.Message)
            Return False
        End If


        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mdatatableFields As New DataTable
        Dim mSQL As String = ""

        Return True

    End Function

    ''' <summary>
    ''' Each edit of the serial box posts back and looks the serial up. Show is called so the item
    ''' dialog is rendered open again after this postback.
    ''' </summary>
    Protected Sub txtSerialNo_TextChanged(sender As Object, e As System.EventArgs) Handles txtSerialNo.TextChanged

        GetItem(txtSerialNo.Text)
        ModalPopupExtender1.Show()
    End Sub
    ''' <summary>
    ''' Fills the dialog's item code and description from the first osri row with the given serial.
    ''' Both boxes are blanked first, so an unknown serial leaves them empty, and the later
    ''' btnAddItem_Click lookup then matches on an empty item code.
    ''' </summary>
    Public Sub GetItem(ByVal serialNo As String)
        txtCode.Text = ""
        txtDescription.Text = ""

        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        ' The left join keeps the osri row even when item has no matching code. Only itemcode and
        ' itmnme are read from the result.
        mSQL = "SELECT  o.itemcode, " & _
            "        i.itmnme, " & _
            "        i.onhold, " & _
            "        o.`status`, " & _
            "        i.invntitem, " & _
            "        i.itmsgrpcod, " & _
            "        i.itmsgrpnam, " & _
            "        i.firmname " & _
            "FROM osri o " & _
            "Left Join item i on i.itmcode=o.itemcode " & _
            "where o.serialno='" & SqlText(Trim(serialNo)) & "' "

        mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        For Each item In mDataTable.Rows
            txtCode.Text = item("itemcode")
            txtDescription.Text = item("itmnme")

            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Returns the next header number for the session branch: the largest numeric value of the last
    ''' six characters of any transNo in that branch, plus one, zero-padded to six digits. Example:
    ''' branch 001 whose highest number is SE-001-000041 gives 41, so this returns SE-001-000042. A
    ''' branch with no rows gets 0 from ifnull and returns SE-001-000001.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""
        Dim mNewTransNo As Long = 0
        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
            "FROM service where brcode='" & SqlText(Session("brcode")) & "'"
        mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        For Each mItem In mDataTable.Rows
            mNewTransNo = CLng(mItem("MaxTrans"))
            Exit For
        Next

        Return "SE-" & CStr(Session("brcode")) & "-" & (mNewTransNo + 1).ToString.PadLeft(6, "0"c)
    End Function
    ''' <summary>
    ''' Returns the next task number for the transaction in txtTransNo: the largest last-three-digit
    ''' suffix among its servicetask rows, plus one, padded to three digits and appended to the
    ''' transaction number. Example: if SE-001-000042-002 is the highest, the result is
    ''' SE-001-000042-003. With no tasks it is SE-001-000042-001. The value is read from the form
    ''' box, not from session, so txtTransNo must already hold the intended number.
    ''' </summary>
    Public Function GenerateNewTaskNo() As String
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""
        Dim mNewTransNo As Long = 0
        mSQL = "SELECT  ifnull(max(cast(right(taskNo,3) as unsigned)),0) as MaxTrans " & _
            "FROM servicetask where transNo='" & SqlText(txtTransNo.Text) & "'"
        mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        For Each mItem In mDataTable.Rows
            mNewTransNo = CLng(mItem("MaxTrans"))
            Exit For
        Next

        Return txtTransNo.Text & "-" & (mNewTransNo + 1).ToString.PadLeft(3, "0"c)
    End Function
    ''' <summary>
    ''' Confirms the serial and code chosen in the item dialog and fills in the return item and its
    ''' sale invoice. It first clears the return fields and locks the remarks and contact boxes. It
    ''' unlocks them only when both the stock record and an invoice line are found. SaveSession runs
    ''' on every exit path, so session always matches what the form shows.
    ''' </summary>
    Protected Sub btnAddItem_Click(sender As Object, e As System.EventArgs) Handles btnAddItem.Click
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        'clear return items fields
        txtRtnSerialNo.Text = ""
        txtRtnCode.Text = ""
        txtRtnDescription.Text = ""

        lblTransDate.Text = ""
        lblTransNo.Text = ""
        lblInvNo.Text = ""
        lblOrNo.Text = ""
        lblCustCode.Text = ""
        lblCustName.Text = ""
        lblPlan.Text = ""
        lblSimCard.Text = ""

        'disable fields
        txtRemarks.Enabled = False
        txtContactName.Enabled = False
        txtContactAddress.Enabled = False
        txtContactTelNo.Enabled = False
        txtContactEmail.Enabled = False


        'SELECT ITEM INFORMATION 
        mSQL = "SELECT  o.itemcode, " & _
            "        i.itmnme, " & _
            "        i.onhold, " & _
            "        o.`status`, " & _
            "        i.invntitem, " & _
            "        i.itmsgrpcod, " & _
            "        i.itmsgrpnam, " & _
            "        i.firmname " & _
            "FROM osri o " & _
            "Left Join item i on i.itmcode=o.itemcode " & _
            "where o.serialno='" & SqlText(Trim(txtSerialNo.Text)) & "'" & _
            "        and o.itemcode = '" & SqlText(txtCode.Text) & "'"

        mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        ' No stock match: the cleared fields are saved to session, and the dialog is left without
        ' a Hide call.
        If mDataTable.Rows.Count = 0 Then
            SaveSession()

            Exit Sub
        Else
            For Each item In mDataTable.Rows
                txtRtnSerialNo.Text = Trim(txtSerialNo.Text)
                txtRtnCode.Text = item("itemcode")
                txtRtnDescription.Text = item("itmnme")

                'SELECT INVOICE
                Dim mDatatable1 As New DataTable
                ' Finds the latest sale of this serial and item: invoice lines are joined to their
                ' headers and sorted newest first, and the loop below reads only the first row.
                mSQL = "Select  " & _
                "  ifnull(l.transNo,'') as transNo, " & _
                "   ifnull(l.brCode,'') as brCode, " & _
                "   ifnull(l.itemcd,'') as itemcd, " & _
                "   ifnull(l.itemnm,'') as itemnm, " & _
                "   ifnull(l.price,0) as price, " & _
                "   ifnull(l.discount,0) as discount, " & _
                "   ifnull(l.linettl,0) as linettl, " & _
                "   h.transDate as transDate, " & _
                "   h.invno, " & _
                "    h.orno, " & _
                "   h.paytype, " & _
                "   h.saleper, " & _
                "   h.custno, " & _
                "    h.custname,  " & _
                "  h.custadd, " & _
                "   h.plan, " & _
                "   h.simcard " & _
                "From invl l " & _
                 "left Join invh h on l.transNo=h.transNo " & _
                "Where l.serNo = '" & SqlText(Trim(txtRtnSerialNo.Text)) & "' " & _
                 "      and l.itemcd = '" & SqlText(txtRtnCode.Text) & "' " & _
                "Order by transDate desc "

                mDatatable1 = mBasePage.GetSQLQuery(mSQL, Session("dbName"))
                ' No invoice found: the serial, code and description stay filled, but the invoice
                ' labels stay blank and the editable fields stay locked. A post attempted now
                ' fails at the date conversion in btnPost_Click.
                If mDatatable1.Rows.Count = 0 Then
                    SaveSession()

                    Exit Sub
                Else
                    For Each mitem1 In mDatatable1.Rows
                        ' Only the first row is used, and the descending sort makes it the most
                        ' recent invoice for this serial.
                        lblTransDate.Text = CStr(Format(CDate(mitem1("transdate")), "MM/dd/yyyy"))
                        lblTransNo.Text = Trim(CStr(mitem1("transNo")))
                        lblInvNo.Text = Trim(CStr(mitem1("invNo")))
                        lblOrNo.Text = Trim(CStr(mitem1("orNo")))
                        lblCustCode.Text = Trim(CStr(mitem1("custNo")))
                        lblCustName.Text = Trim(CStr(mitem1("custname")))
                        lblPlan.Text = Trim(CStr(mitem1("plan")))
                        lblSimCard.Text = Trim(CStr(mitem1("simcard")))

                        'enable fields
                        txtRemarks.Enabled = True
                        txtContactName.Enabled = True
                        txtContactAddress.Enabled = True
                        txtContactTelNo.Enabled = True
                        txtContactEmail.Enabled = True
                        Exit For
                    Next
                End If
            Next


        End If
        ' The session copy lets GetSession in LoadData restore this selection on the next fresh
        ' load of a new record.
        SaveSession()

        ' Closes the item dialog only on full success; both early exits above leave it as it was.
        ModalPopupExtender1.Hide()


    End Sub

    ''' <summary>
    ''' Leaves without clearing session, so the open transNo stays set for the next visit to this
    ''' page.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("ServicesListForm.aspx")
    End Sub

    ''' <summary>
    ''' Copies cells 1 to 3 of the selected gvList row into the item dialog and opens it. What those
    ''' cells hold depends on the column order declared for gvList.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        txtSerialNo.Text = gvList.SelectedRow.Cells(1).Text
        txtCode.Text = gvList.SelectedRow.Cells(2).Text
        txtDescription.Text = gvList.SelectedRow.Cells(3).Text

        ModalPopupExtender1.Show()

    End Sub
    ''' <summary>
    ''' Resets to empty strings the return-item keys that LoadData and GetSession read, plus
    ''' rtnpaymentType and isEnableRtnFields. The keys that only SaveSessionWeb writes (rtnPrice,
    ''' rtnDiscount, rtnTotal, rtnTotalQty, rtnTotalAmount) keep their values.
    ''' </summary>
    Public Sub InitializeSession()
        Session("rtnSerialNo") = ""
        Session("rtnCode") = ""
        Session("rtnDescription") = ""

        Session("rtntransdate") = ""
        Session("rtntransNo") = ""
        Session("rtninvNo") = ""
        Session("rtnorNo") = ""
        Session("rtnpaymentType") = ""
        Session("rtncustCode") = ""
        Session("rtncustName") = ""
        Session("rtncustPlan") = ""
        Session("rtncustSimcard") = ""
        Session("isEnableRtnFields") = ""

    End Sub
    ''' <summary>
    ''' Restores the return item's code, description and invoice details from session into the form.
    ''' LoadData restores the serial number separately.
    ''' </summary>
    Public Sub GetSession()
        txtRtnCode.Text = CStr(Session("rtnCode"))
        txtRtnDescription.Text = CStr(Session("rtnDescription"))

        lblTransDate.Text = CStr(Session("rtntransdate"))
        lblTransNo.Text = CStr(Session("rtntransNo"))
        lblInvNo.Text = CStr(Session("rtninvNo"))
        lblOrNo.Text = CStr(Session("rtnorNo"))
        lblCustCode.Text = CStr(Session("rtncustCode"))
        lblCustName.Text = CStr(Session("rtncustName"))
        lblPlan.Text = CStr(Session("rtncustPlan"))
        lblSimCard.Text = CStr(Session("rtncustSimcard"))
    End Sub
    ''' <summary>
    ''' Stores the trimmed return-item fields under the keys GetSession reads, so a later fresh load
    ''' can rebuild the same selection.
    ''' </summary>
    Public Sub SaveSession()
        Session("rtnSerialNo") = Trim(txtRtnSerialNo.Text)
        Session("rtnCode") = Trim(txtRtnCode.Text)
        Session("rtnDescription") = Trim(txtRtnDescription.Text)

        Session("rtntransdate") = Trim(lblTransDate.Text)
        Session("rtntransNo") = Trim(lblTransNo.Text)
        Session("rtninvNo") = Trim(lblInvNo.Text)
        Session("rtnorNo") = Trim(lblOrNo.Text)
        Session("rtncustCode") = Trim(lblCustCode.Text)
        Session("rtncustName") = Trim(lblCustName.Text)
        Session("rtncustPlan") = Trim(lblPlan.Text)
        Session("rtncustSimcard") = Trim(lblSimCard.Text)

    End Sub
#If False Then ' a second copy of this member; the build keeps the fuller one
    <WebMethod(EnableSession:=True)> _
    Public Shared Function SaveSessionWeb(txtRtnCode As String, _
                                       txtRtnDescription As String, _
                                       txtRtnPrice As String, _
                                       txtRtnDiscount As String, _
                                       txtRtnTotal As String, _
                                       lblTransDate As String, _
                                       lblTransNo As String, _
                                       lblInvNo As String, _
                                       lblOrNo As String, _
                                       lblPaymentType As String, _
                                       lblCustCode As String, _
                                       lblCustName As String, _
                                       lblPlan As String, _
                                       lblSimCard As String) As String

        ' Adding session variable because we assume a user is not requesting from different tabs at the same time
        HttpContext.Current.Session("rtnCode") = Trim(txtRtnCode)
        HttpContext.Current.Session("rtnDescription") = Trim(txtRtnDescription)
        HttpContext.Current.Session("rtnPrice") = Trim(txtRtnPrice)
        HttpContext.Current.Session("rtnDiscount") = Trim(txtRtnDiscount)
        HttpContext.Current.Session("rtnTotal") = Trim(txtRtnTotal)
        HttpContext.Current.Session("rtntransdate") = Trim(lblTransDate)
        HttpContext.Current.Session("rtntransNo") = Trim(lblTransNo)
        HttpContext.Current.Session("rtninvNo") = Trim(lblInvNo)
        HttpContext.Current.Session("rtnorNo") = Trim(lblOrNo)
        HttpContext.Current.Session("rtnpaymentType") = lblPaymentType
        HttpContext.Current.Session("rtncustCode") = Trim(lblCustCode)
        HttpContext.Current.Session("rtncustName") = Trim(lblCustName)
        HttpContext.Current.Session("rtncustPlan") = Trim(lblPlan)
        HttpContext.Current.Session("rtncustSimcard") = Trim(lblSimCard)

        Return "Saved"
    End Function
#End If
    ''' <summary>
    ''' Because it is Shared and marked WebMethod, client script can call it with an AJAX POST to
    ''' this page. EnableSession lets it reach the caller's session through HttpContext.Current. It
    ''' writes the return item and invoice values under the same keys GetSession reads, plus price,
    ''' discount, total, quantity and amount keys, and answers "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
   Public Shared Function SaveSessionWeb(txtRtnCode As String, _
                                  txtRtnDescription As String, _
                                  txtRtnPrice As String, _
                                  txtRtnDiscount As String, _
                                  txtRtnTotal As String, _
                                  lblTransDate As String, _
                                  lblTransNo As String, _
                                  lblInvNo As String, _
                                  lblOrNo As String, _
                                  lblPaymentType As String, _
                                  lblCustCode As String, _
                                  lblCustName As String, _
                                  lblPlan As String, _
                                  lblSimCard As String, _
                                    lblTotalQty As String, _
                                        lblTotalAmount As String) As String

        ' Adding session variable because we assume a user is not requesting from different tabs at the same time
        HttpContext.Current.Session("rtnCode") = Trim(txtRtnCode)
        HttpContext.Current.Session("rtnDescription") = Trim(txtRtnDescription)
        HttpContext.Current.Session("rtnPrice") = Trim(txtRtnPrice)
        HttpContext.Current.Session("rtnDiscount") = Trim(txtRtnDiscount)
        HttpContext.Current.Session("rtnTotal") = Trim(txtRtnTotal)
        HttpContext.Current.Session("rtntransdate") = Trim(lblTransDate)
        HttpContext.Current.Session("rtntransNo") = Trim(lblTransNo)
        HttpContext.Current.Session("rtninvNo") = Trim(lblInvNo)
        HttpContext.Current.Session("rtnorNo") = Trim(lblOrNo)
        HttpContext.Current.Session("rtnpaymentType") = lblPaymentType
        HttpContext.Current.Session("rtncustCode") = Trim(lblCustCode)
        HttpContext.Current.Session("rtncustName") = Trim(lblCustName)
        HttpContext.Current.Session("rtncustPlan") = Trim(lblPlan)
        HttpContext.Current.Session("rtncustSimcard") = Trim(lblSimCard)
        HttpContext.Current.Session("rtnTotalQty") = Trim(lblTotalQty)
        HttpContext.Current.Session("rtnTotalAmount") = Trim(lblTotalAmount)

        Return "Saved"
    End Function

    ''' <summary>
    ''' Records an assessment task. The loop rechecks the number in txtAssessTaskNo and regenerates
    ''' it while a servicetask row already has it. One transaction then inserts the task (stat
    ''' Assessed, owner from the inspected-by box, blank transfer and receiver columns) and sets the
    ''' header's lastBranch to the session branch name and lastStatus to Assessed, so both writes
    ''' happen or neither does. A successful save redirects to the same URL, and that GET reloads
    ''' the header and tasks through LoadData.
    ''' </summary>
    Protected Sub btnAssessOk_Click(sender As Object, e As EventArgs) Handles btnAssessOk.Click
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        'implement transaction
        'check first if existing
        Dim mLoop As Boolean = True
        While mLoop 'dito parin magloloop para full proof yung pag avoid sa same taskno
            mSQL = "Select * From servicetask where taskNo = '" & SqlText(Trim(txtAssessTaskNo.Text)) & "'"
            mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))
            If mDataTable.Rows.Count > 0 Then
                mLoop = True
                txtAssessTaskNo.Text = GenerateNewTaskNo()

            Else
                mLoop = False

                Dim myConn As New MySqlConnection
                Dim myCmd As New MySqlCommand
                Dim myTrans As MySqlTransaction
                Dim myAdapter As New MySqlDataAdapter
                Dim myData As New DataSet

                myConn = mBasePage.GetConnection(Session("dbName"))
                myConn.Open()
                myTrans = myConn.BeginTransaction(IsolationLevel.ReadCommitted)
                With myCmd
                    .Connection = myConn
                    .Transaction = myTrans
                End With
                Try


                    mSQL = "Insert Into servicetask ( " & _
                           " taskNo, " & _
                           " transno, " & _
                           " taskOwner, " & _
                           " taskNote, " & _
                           " brcode, " & _
                           " taskDate, " & _
                           " transto, " & _
                           " transfrom, " & _
                           " receivedBy, " & _
                           " stat, " & _
                           " dtAdded, " & _
                           " usercd " & _
                           " ) Values ( " & _
                            " '" & SqlText(Trim(txtAssessTaskNo.Text)) & "', " & _
                            " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                            " '" & SqlText(Trim(txtAssessInspectedBy.Text)) & "', " & _
                            " '" & SqlText(Trim(txtAssessNotes.Text)) & "', " & _
                            " '" & SqlText(Session("brcode")) & "', " & _
                            " '" & Format(Now, "yyyy-MM-dd") & "', " & _
                            " '', " & _
                            " '', " & _
                            " '', " & _
                            " 'Assessed', " & _
                             " now(), " & _
                            " '" & SqlText(Session("usercd")) & "' " & _
                            " ) "
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    'update service status
                    mSQL = "Update service Set " & _
                        "   lastBranch = '" & SqlText(Session("brnme")) & "', " & _
                          "  lastStatus = 'Assessed'" & _
                        " Where transno = '" & SqlText(Trim(txtTransNo.Text)) & "'"
                    ' The same command and transaction run the header update. The status column is
                    ' untouched, so lblStatus keeps showing Saved.
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    myTrans.Commit()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                Catch ex As Exception
                    ' A failed write rolls back both statements and returns before the redirect,
                    ' so the entered values remain in their boxes.
                    myTrans.Rollback()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                    ShowPopupMessage("Record was not saved. Please check the details and try again.", "Not Saved!", PopupMessageType.Error)
                    Return
                End Try
            End If
        End While

        'refresh page
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Records a transfer task. transto holds the selected destination from cboTransferToBranch,
    ''' and taskOwner holds the delivery person. The header's lastBranch becomes that destination,
    ''' not the current branch, and lastStatus becomes Transferred. Both writes share one
    ''' transaction, and a successful save ends with a redirect to the same URL.
    ''' </summary>
    Protected Sub btnTransferOk_Click(sender As Object, e As EventArgs) Handles btnTransferOk.Click
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        'implement transaction
        'check first if existing
        Dim mLoop As Boolean = True
        While mLoop 'dito parin magloloop para full proof yung pag avoid sa same taskno
            mSQL = "Select * From servicetask where taskNo = '" & SqlText(Trim(txtAssessTaskNo.Text)) & "'"
            mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))
            If mDataTable.Rows.Count > 0 Then
                mLoop = True
                txtAssessTaskNo.Text = GenerateNewTaskNo()

            Else
                mLoop = False

                Dim myConn As New MySqlConnection
                Dim myCmd As New MySqlCommand
                Dim myTrans As MySqlTransaction
                Dim myAdapter As New MySqlDataAdapter
                Dim myData As New DataSet

                myConn = mBasePage.GetConnection(Session("dbName"))
                myConn.Open()
                myTrans = myConn.BeginTransaction(IsolationLevel.ReadCommitted)
                With myCmd
                    .Connection = myConn
                    .Transaction = myTrans
                End With
                Try


                    ' The dropdown value is a branch name, not a code, because PopulateBranch uses
                    ' brnme for both text and value.
                    mSQL = "Insert Into servicetask ( " & _
                           " taskNo, " & _
                           " transno, " & _
                           " taskOwner, " & _
                           " taskNote, " & _
                           " brcode, " & _
                           " taskDate, " & _
                           " transto, " & _
                           " transfrom, " & _
                           " receivedBy, " & _
                           " stat, " & _
                           " dtAdded, " & _
                           " usercd " & _
                           " ) Values ( " & _
                            " '" & SqlText(Trim(txtTransferTaskNo.Text)) & "', " & _
                           " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                           " '" & SqlText(Trim(txtTransferDeliveryPerson.Text)) & "', " & _
                           " '" & SqlText(Trim(txtTransferNotes.Text)) & "', " & _
                           " '" & SqlText(Session("brcode")) & "', " & _
                           " '" & Format(Now, "yyyy-MM-dd") & "', " & _
                           " '" & SqlText(Trim(cboTransferToBranch.SelectedValue)) & "', " & _
                           " '', " & _
                           " '', " & _
                           " 'Transferred', " & _
                            " now(), " & _
                           " '" & SqlText(Session("usercd")) & "' " & _
                            " ) "
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    'update service status
                    mSQL = "Update service Set " & _
                        "   lastBranch = '" & SqlText(Trim(cboTransferToBranch.SelectedValue)) & "', " & _
                          "  lastStatus = 'Transferred'" & _
                        " Where transno = '" & SqlText(Trim(txtTransNo.Text)) & "'"
                    ' lastBranch takes the same branch-name value as transto, so the header points
                    ' at where the item was sent.
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    myTrans.Commit()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                Catch ex As Exception
                    myTrans.Rollback()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                    ShowPopupMessage("Record was not saved. Please check the details and try again.", "Not Saved!", PopupMessageType.Error)
                    Return
                End Try


            End If
        End While

        'refresh page
        Response.Redirect(Request.Url.AbsoluteUri)

       
    End Sub

    ''' <summary>
    ''' Records a release task. taskOwner is whoever released the item, and receivedBy is whoever
    ''' took it. Unlike the other task handlers, the header update here also sets status to Posted
    ''' and stamps dtlastModified and lastModifiedBy. LoadData shows task buttons only while
    ''' lblStatus is Saved, so after the redirect a released record offers no further task actions.
    ''' </summary>
    Protected Sub btnReleaseOK_Click(sender As Object, e As EventArgs) Handles btnReleaseOK.Click
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        'implement transaction
        'check first if existing
        Dim mLoop As Boolean = True
        While mLoop 'dito parin magloloop para full proof yung pag avoid sa same taskno
            mSQL = "Select * From servicetask where taskNo = '" & SqlText(Trim(txtAssessTaskNo.Text)) & "'"
            mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))
            If mDataTable.Rows.Count > 0 Then
                mLoop = True
                txtAssessTaskNo.Text = GenerateNewTaskNo()

            Else
                mLoop = False

                Dim myConn As New MySqlConnection
                Dim myCmd As New MySqlCommand
                Dim myTrans As MySqlTransaction
                Dim myAdapter As New MySqlDataAdapter
                Dim myData As New DataSet

                myConn = mBasePage.GetConnection(Session("dbName"))
                myConn.Open()
                myTrans = myConn.BeginTransaction(IsolationLevel.ReadCommitted)
                With myCmd
                    .Connection = myConn
                    .Transaction = myTrans
                End With
                Try


                    mSQL = "Insert Into servicetask ( " & _
                           " taskNo, " & _
                           " transno, " & _
                           " taskOwner, " & _
                           " taskNote, " & _
                           " brcode, " & _
                           " taskDate, " & _
                           " transto, " & _
                           " transfrom, " & _
                           " receivedBy, " & _
                           " stat, " & _
                           " dtAdded, " & _
                           " usercd " & _
                           " ) Values ( " & _
                           " '" & SqlText(Trim(txtReleaseTaskNo.Text)) & "', " & _
                           " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                           " '" & SqlText(Trim(txtReleaseReleaseBy.Text)) & "', " & _
                           " '" & SqlText(Trim(txtReleaseNotes.Text)) & "', " & _
                           " '" & SqlText(Session("brcode")) & "', " & _
                           " '" & Format(Now, "yyyy-MM-dd") & "', " & _
                           " '', " & _
                           " '', " & _
                           " '" & SqlText(Trim(txtReleaseReceivedBy.Text)) & "', " & _
                            " 'Released', " & _
                           " now(), " & _
                           " '" & SqlText(Session("usercd")) & "' " & _
                           " ) "
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    ' Among the task handlers, only this one changes status; every handler updates
                    ' lastStatus to its own step.
                    mSQL = "Update service " & _
                        "Set    `status`= 'Posted', " & _
                        "   dtlastModified= now(), " & _
                        "   lastBranch = '" & SqlText(Session("brnme")) & "', " & _
                        "  lastStatus = 'Released', " & _
                        "   lastModifiedBy= '" & SqlText(Session("usercd")) & "' " & _
                        "Where transno= '" & SqlText(Trim(txtTransNo.Text)) & "' "
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    myTrans.Commit()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                Catch ex As Exception
                    myTrans.Rollback()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                    ShowPopupMessage("Record was not saved. Please check the details and try again.", "Not Saved!", PopupMessageType.Error)
                    Return
                End Try


            End If
        End While

        'refresh page
        Response.Redirect(Request.Url.AbsoluteUri)


    End Sub

    ''' <summary>
    ''' Records a receipt task. transfrom holds the selected source branch name, and both taskOwner
    ''' and receivedBy take the received-by box. The header's lastBranch goes back to the session
    ''' branch name with lastStatus Received. Both writes share one transaction, followed by a
    ''' redirect to the same URL.
    ''' </summary>
    Protected Sub btnReceivedOK_Click(sender As Object, e As EventArgs) Handles btnReceivedOK.Click
        Dim mDataTable As New DataTable
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        'implement transaction
        'check first if existing
        Dim mLoop As Boolean = True
        While mLoop 'dito parin magloloop para full proof yung pag avoid sa same taskno
            mSQL = "Select * From servicetask where taskNo = '" & SqlText(Trim(txtAssessTaskNo.Text)) & "'"
            mDataTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))
            If mDataTable.Rows.Count > 0 Then
                mLoop = True
                txtAssessTaskNo.Text = GenerateNewTaskNo()

            Else
                mLoop = False

                Dim myConn As New MySqlConnection
                Dim myCmd As New MySqlCommand
                Dim myTrans As MySqlTransaction
                Dim myAdapter As New MySqlDataAdapter
                Dim myData As New DataSet

                myConn = mBasePage.GetConnection(Session("dbName"))
                myConn.Open()
                myTrans = myConn.BeginTransaction(IsolationLevel.ReadCommitted)
                With myCmd
                    .Connection = myConn
                    .Transaction = myTrans
                End With
                Try


                    mSQL = "Insert Into servicetask ( " & _
                           " taskNo, " & _
                           " transno, " & _
                           " taskOwner, " & _
                           " taskNote, " & _
                           " brcode, " & _
                           " taskDate, " & _
                           " transto, " & _
                           " transfrom, " & _
                           " receivedBy, " & _
                           " stat, " & _
                           " dtAdded, " & _
                           " usercd " & _
                           " ) Values ( " & _
                           " '" & SqlText(Trim(txtReceivedTaskNo.Text)) & "', " & _
                           " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                           " '" & SqlText(Trim(txtReceivedReceivedBy.Text)) & "', " & _
                           " '" & SqlText(Trim(txtReceivedNotes.Text)) & "', " & _
                           " '" & SqlText(Session("brcode")) & "', " & _
                           " '" & Format(Now, "yyyy-MM-dd") & "', " & _
                           " '', " & _
                           " '" & SqlText(Trim(cboReceivedFromBranch.SelectedValue)) & "', " & _
                           " '" & SqlText(Trim(txtReceivedReceivedBy.Text)) & "', " & _
                            " 'Received', " & _
                           " now(), " & _
                           " '" & SqlText(Session("usercd")) & "' " & _
                           " ) "
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    'update service status
                    mSQL = "Update service Set " & _
                        "   lastBranch = '" & SqlText(Session("brnme")) & "', " & _
                          "  lastStatus = 'Received'" & _
                        " Where transno = '" & SqlText(Trim(txtTransNo.Text)) & "'"
                    ' Only lastBranch and lastStatus change here; status keeps its value.
                    With myCmd
                        .CommandText = mSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    myTrans.Commit()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                Catch ex As Exception
                    myTrans.Rollback()
                    myAdapter.Dispose()
                    myCmd.Dispose()
                    myConn.Close()
                    ShowPopupMessage("Record was not saved. Please check the details and try again.", "Not Saved!", PopupMessageType.Error)
                    Return
                End Try


            End If
        End While

        'refresh page
        Response.Redirect(Request.Url.AbsoluteUri)


    End Sub

    ''' <summary>
    ''' Fills both branch dropdowns with every branch of type Service, ordered by name. Each item
    ''' uses the branch name as both text and value, so transfer and receipt rows store names, not
    ''' codes. Page_Load calls it only on the first GET.
    ''' </summary>
    Public Sub PopulateBranch()
        Dim mBasePage As New BasePage
        Dim mSQL As String = ""

        Dim mDatatable As New DataTable
        If Session("brcode") = "000" Then
            mSQL = "select ifnull(brCode,'') as brCode, " & _
                "       ifnull(brnme,'') as brnme " & _
                 "from branch where type = 'Service' " & _
                 "Order by brnme "
        Else
            mSQL = "select ifnull(brCode,'') as brCode, " & _
                  "       ifnull(brnme,'') as brnme " & _
                 "from branch where type = 'Service' " & _
                 "Order by brnme "
        End If
        mDatatable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        ' Clearing first means a repeated call never doubles the lists.
        cboTransferToBranch.Items.Clear()
        cboReceivedFromBranch.Items.Clear()
        For Each item In mDatatable.Rows
            cboTransferToBranch.Items.Add(New System.Web.UI.WebControls.ListItem(CStr(item("brnme")), CStr(item("brnme"))))
            cboReceivedFromBranch.Items.Add(New System.Web.UI.WebControls.ListItem(CStr(item("brnme")), CStr(item("brnme"))))
        Next item
    End Sub

    ''' <summary>
    ''' Turns any value into text for a single-quoted SQL literal. Convert.ToString gives an empty
    ''' string for Nothing or DBNull. MySqlHelper.EscapeString escapes quote and backslash
    ''' characters, so they are read as part of the value rather than ending the literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal mValue As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(mValue))
    End Function

    ''' <summary>
    ''' Popup kinds passed to ShowPopupMessage; the callers here use Error and Message.
    ''' </summary>
    Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
    End Enum

End Class
