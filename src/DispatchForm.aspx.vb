Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore.QAccess

''' <summary>
''' Code-behind for the page that creates, drafts, posts, edits and closes one dispatch document: a
''' header row in dispatchh and its lines in dispatchl. Lines added before the header has a number
''' are staged with a blank transno, keyed by branch and user, and are attached to a draft or posted
''' number when the header is saved. Button visibility and the choice of SQL path both follow the
''' status and approval labels filled by ViewData.
''' </summary>
Public Class DispatchForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the approval text produced by ViewData: 'Pending', 'Approved', 'Rejected', 'For Edit'
    ''' or empty. LoadData, btnPost_Click and the save methods branch on these exact strings.
    ''' </summary>
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Creator's user code as loaded by ViewData. LoadData compares it with Session("usercd") so
    ''' that on a draft only the creator gets Post and Edit.
    ''' </summary>
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Document status text ('New', 'Draft', 'Open', 'Closed'). Print enabling, the post path and
    ''' the draft path are all chosen from this label, so its values must match the status strings
    ''' written to dispatchh.
    ''' </summary>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDriver As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds a posted number, a draft number or nothing. Empty means the grid and the line queries
    ''' work on the current user's staged lines, whose transno is blank.
    ''' </summary>
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPlate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtDeliveryDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtDrNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddItemByDrNo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtRemarks As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Hosts the Add New button that CreateButtons adds at runtime. Other methods reach that button
    ''' through ActionPanel.FindControl("btnAddNew").
    ''' </summary>
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAsDraft As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrints As Global.System.Web.UI.HtmlControls.HtmlButton
    ''' <summary>
    ''' List element that GetPrintLayout refills with one link per active print layout.
    ''' </summary>
    Protected WithEvents ulPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchCustomer As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchCustomer As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelCustomer As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvCustomerList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnForApproval As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvInvoiceSchedule As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Access level for the DeliveryMonitoring module, set during Init. Page_Load reads it to lock
    ''' the form when the level is Browse.
    ''' </summary>
    Private mModuleAccess As UserAccess.AccessType
    ''' <summary>
    ''' Shared instance used for the access lookup, the approval requirement check and sending
    ''' approval notifications.
    ''' </summary>
    Private QUserAccess As New UserAccess

    Private Property btnCopyFromSO As Object

    ''' <summary>
    ''' Formats a quantity with the session's Q_FormatQty composite pattern. For example, a pattern
    ''' of "{0:N2}" turns "1234.5" into "1,234.50". Non-numeric input returns an empty string
    ''' instead of reaching CDbl.
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim mValue As String

        mValue = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return mValue
    End Function

    ''' <summary>
    ''' Same approach as DisplayQty, using the Q_FormatPrice session pattern.
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim mValue As String

        mValue = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If

        Return mValue
    End Function

    ''' <summary>
    ''' Same approach as DisplayQty, using the Q_FormatPercent session pattern.
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim mValue As String

        mValue = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        Return mValue
    End Function

    ''' <summary>
    ''' Runs on every request, postbacks included. The login check and master labels come first,
    ''' then the access check, which also recreates the dynamic Add New button. Because the button
    ''' is rebuilt in Init, its Click handler is wired in time for postback events to fire.
    ''' </summary>
    Private Sub DispatchForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Dispatch")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.DeliveryMonitoring)
    End Sub

    ''' <summary>
    ''' Looks up the user's access for the given module in the session database. NoAccess redirects
    ''' to the denied page; any other level gets the Add New button.
    ''' </summary>
    Public Sub CheckUserAccess(mModule As UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' Data is loaded only on the first request. On postbacks the controls keep their values from
    ''' view state. Browse-only users then have every editing control switched off.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
            If mModuleAccess = UserAccess.AccessType.Browse Then
                DisableButtons()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the page into read-only mode for Browse access. It hides the save, post, cancel, close
    ''' and Add New actions, and locks the header fields and grid. Printing stays tied to the status
    ''' label.
    ''' </summary>
    Public Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Printing is allowed only for Draft, Closed or Open documents. A 'New' document has no
        ' number to print.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        ' Add New is created at runtime, so it is located by ID. TryCast with a Nothing check
        ' keeps this from throwing if the button is absent.
        Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If

        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
    End Sub


    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Discards lines added during this session of editing before returning to the list. The saved
    ''' header and older lines stay.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        Response.Redirect("DispatchListForm.aspx")
    End Sub

    ''' <summary>
    ''' Deletes dispatch lines the current user added but never committed to the header. For a new
    ''' document the transno is blank, so all of that user's staged lines in the branch go.
    ''' </summary>
    Public Sub RemoveUnSavedLine()
        Dim sSQL As String = ""
        Dim bp As New BasePage

        sSQL = "Delete from dispatchl " &
               "Where transNo='" & SqlText(Trim(txtTransNo.Text)) & "' " &
               "       and brCode = '" & Session("brcode") & "'" &
               "       and usercd = '" & Session("usercd") & "'"

        ' For an existing document, only lines added after the header's last save are removed. The
        ' header is matched by draft or posted number, and dtAdded is used when it was never
        ' modified. For example, with a header saved at 10:00, a line added at 10:05 is deleted
        ' and one from 09:50 is kept.
        If Trim(txtTransNo.Text) <> "" Then
            sSQL = sSQL & " and dtAdded > (select ifnull(h.dtlastModified, h.dtAdded) from dispatchh h " &
                   "Where h.draftNo='" & SqlText(Trim(txtTransNo.Text)) & "' or h.transNo='" & SqlText(Trim(txtTransNo.Text)) & "' limit 1)"
        End If

        bp.RunSQL(sSQL, Session("dbName"))


    End Sub

    ''' <summary>
    ''' Adds the Add New button to ActionPanel and wires it to btnAddNew_Click. This is called from
    ''' Init on every request, so the button exists when its postback event is raised.
    ''' </summary>
    Public Sub CreateButtons()
        Dim btnAddNew As New Button With {.ID = "btnAddNew", .Text = "Add New"}

        AddHandler btnAddNew.Click, AddressOf Me.btnAddNew_Click
        ActionPanel.Controls.Add(btnAddNew)
    End Sub

    ''' <summary>
    ''' Sends users without a session login to the login page. It then fills the master page's name,
    ''' branch, department and module labels from session values.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        ' The labels live on the master page, so they are found through Page.Master. A missing
        ' label would make the cast return Nothing and the Text assignment throw.
        lbl = CType(Me.Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Me.Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    ''' <summary>
    ''' Chooses between new mode and view mode from the "id" query string, then sets fields, buttons
    ''' and the line grid to match.
    ''' </summary>
    Public Sub LoadData()
        txtTransNo.Text = Request.QueryString("id")
        ' No id means a new document. Both dates default to today, the status becomes 'New', and
        ' the grid is editable with Apply Changes pending.
        If Trim(txtTransNo.Text) = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
            lblStatus.Text = "New"
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If
            btnAddItem.Visible = True

            txtDriver.Focus()

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            EnableFields(False)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            ViewData()
            GetPrintLayout()

            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = True
            End If
            btnEdit.Visible = True

            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            ' Any approval state other than empty or 'For Edit' ('Pending', 'Approved',
            ' 'Rejected') removes Edit and Close.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If

            ' Open documents can be edited. Drafts show Post and Edit only when the approval is
            ' empty, Approved or For Edit, and only to the user who added the draft.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = False
                btnClose.Enabled = False

                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If


                btnEdit.Enabled = True

            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                btnPost.Visible = True
                btnEdit.Enabled = True
            End If
        End If

        ' Runs after the number is settled, because PopulateItems picks staged lines or the
        ' document's lines from txtTransNo.
        PopulateItems()

        ' The grid is editable only while composing a new document. Existing documents start
        ' locked until Edit is pressed.
        If Trim(txtTransNo.Text) = "" Then
            EnableDisableGvList(True)
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Row hook for the line grid. It routes the delete link through the client-side
    ''' confirmLineDelete function, passing the link's UniqueID so the script can trigger that
    ''' link's postback once confirmed.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim lnkDelete As LinkButton = DirectCast(e.Row.FindControl("lnkDelete"), LinkButton)
            lnkDelete.OnClientClick = "return confirmLineDelete(this,'" & lnkDelete.UniqueID & "');"

            Dim txtAddress As TextBox = DirectCast(e.Row.FindControl("txtAddress"), TextBox)
            Dim lblAddress As Label = DirectCast(e.Row.FindControl("lblAddress"), Label)

            Dim nSchedsArr = e.Row.Cells(1).Text


        End If
    End Sub

    ''' <summary>
    ''' Binds the line grid. With a blank number it shows the staged lines for this branch and user;
    ''' otherwise it shows the lines whose transno equals the number. Lines are ordered by lid.
    ''' </summary>
    Public Sub PopulateItems(Optional ByVal sortExpression As String = Nothing)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "" &
               "select p.lid,        p.deltransno,        p.customercode,        p.customerrefNo,        p.customerName,        p.address,        p.amountCollected " &
               "From dispatchl p "

        ' A blank transno marks staged lines. The branch and user filters keep each user's unsaved
        ' lines separate.
        If Trim(txtTransNo.Text) = "" Then

            sSQL = sSQL & "" &
               "where p.transno=''" &
               "       and p.brcode='" & Session("brcode") & "'" &
               "       and p.usercd='" & Session("usercd") & "' " &
               "Order by p.lid  "

        Else
            sSQL = sSQL & "" &
               "where p.transno='" & SqlText(Trim(txtTransNo.Text)) & "' " &
               "Order by p.lid  "
        End If

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

        ' Column 5 and the Add Item button are shown only while the number is blank, that is,
        ' while composing a new document.
        If Trim(txtTransNo.Text) = "" Then
            gvList.Columns(5).Visible = True
            btnAddItem.Visible = True
        Else
            gvList.Columns(5).Visible = False
            btnAddItem.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Loads the header into the form. The case expression maps approvalStat codes 1 to 4 to
    ''' 'Pending', 'Approved', 'Rejected' and 'For Edit'; any other value or NULL becomes an empty
    ''' string.
    ''' </summary>
    Public Sub ViewData()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""

        sSQL = "" &
               "select " &
               "   transno,    brcode,    status,    transDate,    remarks,    deliveryDate,    driver,    plate,    p.dtAdded,    p.addedByuser,    ifNUll((Case p.approvalStat " &
               "           when 1 then 'Pending' " &
               "           when 2 then 'Approved' " &
               "           when 3 then 'Rejected' when 4 then 'For Edit' " &
               "           Else '' " &
               "           End),'') as approvalStat " &
               "From dispatchh p "

        ' Looks up by posted number first. If nothing matches, it retries by draft number, so
        ' either kind of id opens the record.
        dt = bp.GetSQLQuery(sSQL & "Where p.transno='" & SqlText(Trim(txtTransNo.Text)) & "' ", Session("dbName"))

        If dt.Rows.Count = 0 Then
            dt = bp.GetSQLQuery(sSQL & "Where p.draftno='" & SqlText(Trim(txtTransNo.Text)) & "' ", Session("dbName"))
        End If

        ' Only the first matching row is used. If no row matches, the form keeps its current
        ' values.
        For Each r In dt.Rows

            lblStatus.Text = r("status")
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")

            lblStatus.Attributes("title") = "Audit Trail"
            ' Builds the audit tooltip shown on the status label. Apostrophes are stripped from
            ' the user name, and an unparsable dtAdded leaves the date part blank.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(r("addedByUser"), "'", "") & "</br>" &
                                                   "Date Added: " & If(IsDate(r("dtAdded")), Format(CDate(r("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")

            txtRemarks.Text = r("remarks")
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDriver.Text = r("driver")
            txtPlate.Text = r("plate")

            lblApprovalStatus.Text = r("approvalStat")
            lblAddedByUser.Text = r("addedByuser")

            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Blanks the header fields and labels. It leaves the line grid and button states to the
    ''' caller.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        txtDriver.Text = ""
        txtPlate.Text = ""
        txtRemarks.Text = ""
    End Sub

    ''' <summary>
    ''' Toggles the editable header inputs. The number field is not included, so callers disable
    ''' txtTransNo separately.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable

        txtDriver.Enabled = mEnable
        txtPlate.Enabled = mEnable
        txtRemarks.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Posts the document inside one Serializable transaction. A posted number is issued when the
    ''' document is a draft or still unnumbered. A draft header is then renamed, or a new header
    ''' inserted, and its lines are moved to the posted number. Both outcomes report through a
    ''' popup.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)
        Dim bp As New BasePage
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim bTrans As Boolean = True
        Dim newTransNo As Long = 0

        Dim MysqlConn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim Tran As MySqlTransaction
        Dim sda As New MySqlDataAdapter
        Dim dsItems As New DataSet

        ' The number lookup, collision check and writes all run on this connection and
        ' transaction, so the max read and the insert are made under the same Serializable
        ' transaction.
        MysqlConn = bp.GetConnection(Session("dbName"))
        Try
        MysqlConn.Open()
        Tran = MysqlConn.BeginTransaction(IsolationLevel.Serializable)
        With cmd
            .Connection = MysqlConn
            .Transaction = Tran
        End With

        ' Drafts and unsaved documents get a new posted number. Other callers keep the number
        ' passed in.
        If Trim(lblStatus.Text) = "Draft" Or Trim(txtTransNo.Text) = "" Then

            Dim ds As New DataSet
            ' Takes the numeric value of the last six characters of every transNo in the branch.
            ' For example, with branch "01" and a highest suffix of 42, the result is
            ' "DIS-01-000043". Zero rows or NULLs give 0, so the first number is 000001.
            sSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM dispatchh where brcode='" & Session("brcode") & "'"
            cmd.CommandText = sSQL
            cmd.CommandTimeout = 360

            sda = New MySqlDataAdapter(cmd)
            sda.Fill(ds)

            dt = ds.Tables(0)

            For Each dr As DataRow In dt.Rows
                newTransNo = dr("MaxTrans")
                Exit For
            Next

            transNo = "DIS-" & Session("brcode") & "-" & (newTransNo + 1).ToString().PadLeft(6, "0")

        End If

        ' Repeats until the candidate number is not already present in dispatchh. The write path
        ' runs only on the pass where no match is found.
        While bTrans = True
            Dim ds As New DataSet
            sSQL = "Select * From dispatchh where transNo = '" & SqlText(Trim(transNo)) & "'"
            cmd.CommandText = sSQL
            cmd.CommandTimeout = 360
            sda = New MySqlDataAdapter(cmd)
            sda.Fill(ds)

            dt = ds.Tables(0)

            ' On a collision the max is re-read and a new candidate is built the same way as
            ' above.
            If dt.Rows.Count > 0 Then
                bTrans = True

                Dim newDs As New DataSet
                sSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM dispatchh where brcode='" & Session("brcode") & "'"
                cmd.CommandText = sSQL
                cmd.CommandTimeout = 360
                sda = New MySqlDataAdapter(cmd)
                sda.Fill(newDs)

                dt = newDs.Tables(0)

                For Each dr As DataRow In dt.Rows
                    newTransNo = dr("MaxTrans")
                    Exit For
                Next

                transNo = "DIS-" & Session("brcode") & "-" & (newTransNo + 1).ToString().PadLeft(6, "0")

            Else
                bTrans = False

                Try
                    ' A draft with a number keeps its header row: the update matches on draftNo,
                    ' sets transNo and switches the status to 'Open'. Anything else inserts a
                    ' fresh Open header.
                    If Trim(lblStatus.Text) = "Draft" And Trim(txtTransNo.Text) <> "" Then
                        sSQL = "" &
                            "Update dispatchh set " &
                            "   transNo = '" & SqlText(transNo) & "', " &
                            "   brcode = '" & Session("brcode") & "', " &
                            "   status = 'Open', " &
                            "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                            "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                            "   driver = '" & SqlText(Trim(txtDriver.Text)) & "', " &
                            "   plate = '" & SqlText(Trim(txtPlate.Text)) & "', " &
                            "   remarks = '" & SqlText(Trim(txtRemarks.Text)) & "',  " &
                            "   dtlastModified = now(), " &
                            "   lastmodifiedByUser = '" & Session("usercd") & "'  " &
                            "Where draftNo = '" & SqlText(Trim(txtTransNo.Text)) & "' "

                        cmd.CommandText = sSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Moves the draft's lines from the draft number to the posted number. The
                        ' parameters are cleared afterwards so the later commands on this command
                        ' object do not carry them.
                        sSQL = "" &
                           "Update dispatchl set " &
                           "   transno=@transNo " &
                           "where transno=@draftNo"

                        cmd.CommandText = sSQL
                        cmd.CommandType = CommandType.Text
                        cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
                        cmd.Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    Else
                        sSQL = "" &
                            "Insert Into dispatchh ( " &
                            " transno, " &
                            " brcode, " &
                            " status, " &
                            " transDate, " &
                            " deliveryDate, " &
                            " driver, " &
                            " plate, " &
                            " remarks, " &
                            " dtAdded, " &
                            " addedByuser " &
                            " ) Values ( " &
                            " '" & SqlText(Trim(transNo)) & "', " &
                            " '" & Session("brcode") & "', " &
                            " 'Open', " &
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & SqlText(Trim(txtDriver.Text)) & "', " &
                            " '" & SqlText(Trim(txtPlate.Text)) & "', " &
                            " '" & SqlText(Trim(txtRemarks.Text)) & "', " &
                            " now(), " &
                            " '" & Session("usercd") & "' " &
                            " ) "

                        cmd.CommandText = sSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' For a new document, the user's staged lines in the branch are claimed by
                        ' writing the new number into their blank transno.
                        sSQL = "" &
                           "Update dispatchl set " &
                           "   transno='" & SqlText(Trim(transNo)) & "' " &
                           "where transno=''" &
                           "       and brcode='" & Session("brcode") & "'" &
                           "       and usercd='" & Session("usercd") & "'"

                        cmd.CommandText = sSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                    End If

                    ' Commits before touching the UI. The number is written back to the form, and
                    ' ViewData reloads the saved header so the labels reflect the database.
                    Tran.Commit()
                    sda.Dispose()
                    cmd.Dispose()
                    MysqlConn.Close()

                    txtTransNo.Text = transNo

                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    ViewData()
                    GetPrintLayout()

                    btnPost.Visible = False
                    btnCancel.Visible = False
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If
                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    btnClose.Visible = False

                    PopulateItems()

                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                    EnableDisableGvList(False)
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False

                Catch ex As Exception
                    ' Any failure in the writes rolls back every statement above, including the
                    ' line renames. The apostrophe-free message goes to the popup.
                    Tran.Rollback()
                    sda.Dispose()
                    cmd.Dispose()
                    MysqlConn.Close()

                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try

            End If

        End While
        Catch ex As Exception
            ' Handles failures outside the inner block, such as opening the connection or reading
            ' the numbers. It rolls back only if the connection is still open.
            If MysqlConn.State = ConnectionState.Open Then
                If Tran IsNot Nothing Then Tran.Rollback()
                MysqlConn.Close()
            End If
            sda.Dispose()
            cmd.Dispose()

            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the document as a draft. A blank number receives a new draft number and the header is
    ''' inserted, with the staged lines attached to it; an existing draft number updates the header
    ''' in place. Each path commits in its own ReadCommitted transaction.
    ''' </summary>
    Public Sub SaveDraftDocument()
        Dim bp As New BasePage
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim bTrans As Boolean = True

        ' Only unnumbered documents get a draft number. The loop regenerates the number until no
        ' dispatchh row already uses it.
        If Trim(txtTransNo.Text) = "" Then
            txtTransNo.Text = GenerateNewDraftNo()
            While bTrans = True
                sSQL = "Select * From dispatchh where draftNo = '" & SqlText(Trim(txtTransNo.Text)) & "'"
                dt = bp.GetSQLQuery(sSQL, Session("dbName"))

                If dt.Rows.Count > 0 Then
                    bTrans = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    bTrans = False


                    Dim MysqlConn As New MySqlConnection
                    Dim cmd As New MySqlCommand
                    Dim Tran As MySqlTransaction
                    Dim sda As New MySqlDataAdapter
                    Dim ds As New DataSet

                    MysqlConn = bp.GetConnection(Session("dbName"))
                    MysqlConn.Open()
                    Tran = MysqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With cmd
                        .Connection = MysqlConn
                        .Transaction = Tran
                    End With

                    Try
                        ' A 'New' document inserts a Draft header and then claims the user's
                        ' staged lines. Any other status updates the header matched by the draft
                        ' number.
                        If Trim(lblStatus.Text) = "New" Then
                            sSQL = "" &
                                "Insert Into dispatchh ( " &
                                " draftNo, " &
                                " brcode, " &
                                " status, " &
                                " transDate, " &
                                " deliveryDate, " &
                                " driver, " &
                                " plate, " &
                                " remarks, " &
                                " dtAdded, " &
                                " addedByuser " &
                                " ) Values ( " &
                                " '" & SqlText(Trim(txtTransNo.Text)) & "', " &
                                " '" & Session("brcode") & "', " &
                                " 'Draft', " &
                                " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                " '" & SqlText(Trim(txtDriver.Text)) & "', " &
                                " '" & SqlText(Trim(txtPlate.Text)) & "', " &
                                " '" & SqlText(Trim(txtRemarks.Text)) & "', " &
                                " now(), " &
                                " '" & Session("usercd") & "' " &
                                " ) "

                            cmd.CommandText = sSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            ' Writes the draft number into the blank transno of this user's staged
                            ' lines in the branch, tying them to the new header.
                            sSQL = "" &
                               "Update dispatchl set " &
                               "   transno='" & SqlText(Trim(txtTransNo.Text)) & "' " &
                               "where transno=''" &
                               "       and brcode='" & Session("brcode") & "'" &
                               "       and usercd='" & Session("usercd") & "'"

                            cmd.CommandText = sSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        Else
                            sSQL = "" &
                                     "Update dispatchh set " &
                                     "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                     "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                     "   driver = '" & SqlText(Trim(txtDriver.Text)) & "', " &
                                     "   plate = '" & SqlText(Trim(txtPlate.Text)) & "', " &
                                     "   remarks = '" & SqlText(Trim(txtRemarks.Text)) & "',  " &
                                     "   dtlastModified = now(), " &
                                     "   lastmodifiedByUser = '" & Session("usercd") & "'  " &
                                     "Where draftNo = '" & SqlText(Trim(txtTransNo.Text)) & "' "

                            cmd.CommandText = sSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        End If


                        Tran.Commit()
                        sda.Dispose()
                        cmd.Dispose()
                        MysqlConn.Close()

                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        ' Sets the status to Draft before ViewData reloads the header from the
                        ' database, so the printing rule below sees 'Draft' even if the reload
                        ' finds no row.
                        lblStatus.Text = "Draft"
                        ViewData()
                        GetPrintLayout()


                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnClose.Visible = False
                        Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAddNew) Then
                            btnAddNew.Visible = True
                        End If

                        ' Edit is offered again only when no approval is running or the approver
                        ' sent the draft back for edit.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        PopulateItems()

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")

                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        Tran.Rollback()
                        sda.Dispose()
                        cmd.Dispose()
                        MysqlConn.Close()

                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If

            End While

        Else

            ' Existing draft: only the editable header fields and the modification audit columns
            ' are updated. Lines were already written by Add Item and Apply Changes.
            Dim MysqlConn As New MySqlConnection
            Dim cmd As New MySqlCommand
            Dim Tran As MySqlTransaction
            Dim sda As New MySqlDataAdapter
            Dim ds As New DataSet

            MysqlConn = bp.GetConnection(Session("dbName"))
            MysqlConn.Open()
            Tran = MysqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
            With cmd
                .Connection = MysqlConn
                .Transaction = Tran
            End With

            Try
                sSQL = "" &
                         "Update dispatchh set " &
                         "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                         "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                         "   driver = '" & SqlText(Trim(txtDriver.Text)) & "', " &
                         "   plate = '" & SqlText(Trim(txtPlate.Text)) & "', " &
                         "   remarks = '" & SqlText(Trim(txtRemarks.Text)) & "',  " &
                         "   dtlastModified = now(), " &
                         "   lastmodifiedByUser = '" & Session("usercd") & "'  " &
                         "Where draftNo = '" & SqlText(Trim(txtTransNo.Text)) & "' "

                cmd.CommandText = sSQL
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()

                Tran.Commit()
                sda.Dispose()
                cmd.Dispose()
                MysqlConn.Close()

                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False

                ' The status label is not set here. ViewData refreshes it from the saved header.
                ViewData()
                GetPrintLayout()

                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnClose.Visible = False
                Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btnAddNew) Then
                    btnAddNew.Visible = True
                End If
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If

                PopulateItems()

                ShowPopupMessage("Record Successfully Updated!", "Updated!")

                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False

            Catch ex As Exception
                Tran.Rollback()
                sda.Dispose()
                cmd.Dispose()
                MysqlConn.Close()

                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Validates first, then gates posting on the approval state. With no approval or 'For Edit',
    ''' the module may demand approval, in which case the approval dialog opens instead of posting.
    ''' 'Pending' and 'Rejected' block posting, and 'Approved' posts directly.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() Then

            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then

                'Check first if need for Approval
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.Dispatch, Session("dbName"), "") Then

                    txtApprovalRemarks.Focus()
                    ' Opens the client-side approval dialog. The actual request is made later by
                    ' btnForApproval_Click.
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)

                Else

                    PostDocument(txtTransNo.Text)

                End If

            ElseIf lblApprovalStatus.Text = "Pending" Then
                ' Pending and Rejected only show a message. Any other label value falls through
                ' with no action.
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then

                PostDocument(txtTransNo.Text)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Saves the document as a draft, then sends the approval notification for that draft number.
    ''' On success the label shows 'Pending' and Edit is hidden.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim mTR As String = ""

        ' For a document that is not yet a draft, the number is computed ahead of the save with
        ' the same max+1 query that SaveDraftDocument uses for an unnumbered document. It matches
        ' the saved number when no other draft is created in between.
        If lblStatus.Text <> "Draft" Then
            mTR = GenerateNewDraftNo()
        Else
            mTR = txtTransNo.Text
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)

        ' The draft must exist before the notification refers to it. A failed save shows its own
        ' popup, but the notification below is still attempted.
        SaveDraftDocument()

        ' A nonzero return from SendNotification is treated as failure, and the label stays
        ' unchanged in that case.
        If QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.Dispatch, mTR, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else

            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"

        End If


    End Sub

    ''' <summary>
    ''' Saves a draft only when validation passes, so drafts obey the same field and line rules as
    ''' posting.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() Then
            SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' Checks the form in order and stops at the first problem with a popup: unapplied grid edits,
    ''' dates, driver, plate, and then that at least one line exists.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        Dim dt As DataTable
        Dim sSQL As String
        Dim bp As BasePage

        ' An enabled Apply Changes button means grid edits have not been written to dispatchl yet.
        ' Save and post are refused until they are applied.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        ElseIf Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, (CDate(txtTransDate.Text)).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        ElseIf Trim(txtDriver.Text) = "" Then
            ShowPopupMessage("Please enter driver name.", "No Entry")
            Return False
        ElseIf Trim(txtPlate.Text) = "" Then
            ShowPopupMessage("Please enter the plate number.", "No entry")
            Return False
        Else
            dt = New DataTable
            sSQL = ""
            bp = New BasePage
            ' Counts staged lines for an unnumbered document, or lines under the current number
            ' otherwise.
            If Trim(txtTransNo.Text) = "" Then
                sSQL = "select * " &
                       "From dispatchl  p " &
                       "where transno=''" &
                       "        and brcode='" & Session("brcode") & "'" &
                       "       and usercd='" & Session("usercd") & "'"
            Else
                sSQL = "select * " &
                               "From dispatchl  p " &
                               "where transno='" & SqlText(Trim(txtTransNo.Text)) & "' "
            End If
            dt = bp.GetSQLQuery(sSQL, Session("dbName"))
            If dt.Rows.Count = 0 Then
                ShowPopupMessage("Please add an item first before posting.", "No Item found!")
                Return False
            Else
                Return True
            End If
        End If


    End Function

    ''' <summary>
    ''' Builds the next draft number from the highest numeric last-six-character suffix among all
    ''' draft numbers, across every branch. For example, a highest suffix of 7 gives
    ''' "DRAFT-DIS-000008", and an empty table gives "DRAFT-DIS-000001".
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim newTransNo As Long = 0
        Dim bp As New BasePage

        sSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM dispatchh"

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        For Each r In dt.Rows
            newTransNo = r("MaxTrans")
            Exit For
        Next

        Return "DRAFT-DIS-" & (newTransNo + 1).ToString().PadLeft(6, "0")

    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("DispatchListForm.aspx")
    End Sub

    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim sSQL As String = ""
        Dim bp As New BasePage
        ' The link's CommandArgument is split on ';' and only the first part, the line's lid, is
        ' used.
        Dim commandArgs As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(New Char() {";"c})
        Dim lID As String = commandArgs(0)

        ' Besides the lid, the delete is limited to the current document number and the current
        ' user, so only lines the user added on this document can go.
        sSQL = "Delete From dispatchl " &
               "Where lID='" & SqlText(Trim(lID)) & "' " &
               "       and transno='" & SqlText(Trim(txtTransNo.Text)) & "' " &
               "      and usercd = '" & Session("usercd") & "' "

        bp.RunSQL(sSQL, Session("dbName"))

        PopulateItems()

    End Sub

    ''' <summary>
    ''' Escapes text for embedding in single-quoted SQL literals. Backslashes are doubled first,
    ''' then apostrophes. For example, O'Brien becomes O''Brien, and A\B becomes A\\B.
    ''' </summary>
    Private Function SqlText(ByVal mValue As String) As String
        Return Replace(Replace(mValue, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Runs the client AlertMessage function. The message is placed inside a single-quoted script
    ''' string, which is why callers strip apostrophes from exception text. Registration uses the
    ''' fixed key "Alert", and ASP.NET emits only one block per type and key per request.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Switches the page to a fresh document without reloading it. The number is cleared before
    ''' PopulateItems, so the grid shows this user's staged lines, if any, rather than the previous
    ''' document's lines.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        txtTransNo.Text = ""
        PopulateItems()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        lblStatus.Text = "New"
        Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnEdit.Visible = False

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Reopens the header fields and line grid for changes. Apply Changes is turned on, so grid
    ''' edits must be applied before validation lets a save through.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If
        btnEdit.Visible = False

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Copies the selected row's name column into the driver field and closes the search dialog.
    ''' Cell text is HTML-decoded because the grid encodes bound values.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim customerCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim customerName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)

        txtDriver.Text = customerName

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Searches for sources to dispatch and shows them in the item dialog. It returns at most 20
    ''' rows, newest first.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""


        ' The first part lists deliveries that no dispatch line references yet, matched on number
        ' or customer name. The address is the customer's first 'S' address by lineNum. The second
        ' part lists inventory transfers matched on number, using the destination warehouse as the
        ' customer and a comma-joined warehouse address that skips empty parts.
        sSQL = "" &
                "select d.transNo,        ifnull(d.customerRefNo, '') as refno,        date_format(d.transdate,'%m/%d/%Y') as transdate,        ifnull(c.customerName,'') as customername,        ifnull((Select address                  from customeraddress                  where cardcode = c.code                     and adresType = 'S'                 order by lineNum                 limit 1 ),'') as address From deliveryh d left Join Customer c on d.customercode = c.code  left outer Join dispatchl ds on d.transNo = ds.deltransNo  where (d.transNo like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%'    OR c.customername LIKE '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%')    And ds.transNo Is null UNION ALL SELECT A.transNo, " & vbTab & "    A.prfNo,        A.transDate,        A.toWarehouse AS customerName,          IFNULL(CONCAT(CASE WHEN IFNULL(B.streetPOBox, '') = '' THEN '' ELSE CONCAT(B.streetPOBox, ', ') END,
                                    CASE WHEN IFNULL(B.streetNo, '') = '' THEN '' ELSE CONCAT(B.streetNo, ', ') END,
                                    CASE WHEN IFNULL(B.block, '') = '' THEN '' ELSE CONCAT(B.block, ', ') END,
                                    CASE WHEN IFNULL(B.bldngFlrRm, '') = '' THEN '' ELSE CONCAT(B.bldngFlrRm, ', ') END,
                                    CASE WHEN IFNULL(B.city, '') = '' THEN '' ELSE CONCAT(B.city, ', ') END, 
                                    CASE WHEN IFNULL(B.zipCode, '') = '' THEN '' ELSE CONCAT(B.zipCode, ', ') END,
                                    CASE WHEN IFNULL(B.province, '') = '' THEN '' ELSE CONCAT(B.province, ', ') END,
                                    CASE WHEN IFNULL(B.country, '') = '' THEN '' ELSE CONCAT(B.country, ', ') END, 
                                    CASE WHEN IFNULL(B.state, '') = '' THEN '' ELSE CONCAT(B.state, ', ') END,
                                    CASE WHEN IFNULL(B.tin, '') = '' THEN '' ELSE CONCAT(B.tin, ', ') END,
                                    CASE WHEN IFNULL(B.gln, ', ') = '' THEN '' ELSE CONCAT(B.gln, ', ') END ), '') as address FROM inventorytransferh A LEFT JOIN warehouse B ON A.toWarehouse = B.warehouseCode WHERE A.transNo Like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' Order by transDate desc, transNo desc LIMIT 20"

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)

    End Sub

    ''' <summary>
    ''' Marks the header Closed, recording the time, the user and the 'Dispatch' module. It then
    ''' returns to the list. The update matches on transNo only.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim sSQL As String = ""
        Dim bp As New BasePage

        sSQL = "Update dispatchh  SET " &
               "   `status` = 'Closed', " &
               "   `dtClosed` = now(), " &
               "   `closedByUser` = '" & Session("usercd") & "', " &
               "   `closedFromModule` = 'Dispatch' " &
               "Where transNo='" & SqlText(Trim(txtTransNo.Text)) & "' "

        bp.RunSQL(sSQL, Session("dbName"))

        Response.Redirect("DispatchListForm.aspx")

    End Sub

    ''' <summary>
    ''' Writes every grid row's address and amount back to dispatchl, matched by the row's lid. It
    ''' then locks the grid and swaps the button states, which satisfies the Apply Changes check in
    ''' ValidateFields.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim sSQL As String = ""
        Dim bp As New BasePage

        ' An empty grid cannot be applied, and the buttons stay as they are.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
        Else
            For Each gvrrow As GridViewRow In gvList.Rows
                If gvrrow.RowType = DataControlRowType.DataRow Then

                    Dim nSchedsArr = gvrrow.Cells(1).Text

                    Dim txtAddress = TryCast(gvrrow.Cells(0).FindControl("txtAddress"), TextBox)
                    Dim lblAddress = TryCast(gvrrow.Cells(0).FindControl("lblAddress"), Label)

                    Dim lblLid = TryCast(gvrrow.Cells(0).FindControl("lblLid"), Label)

                    Dim txtAmountCollected = TryCast(gvrrow.Cells(0).FindControl("txtAmountCollected"), TextBox)

                    ' Non-numeric amounts are saved as 0. For example, "1,500" passes IsNumeric
                    ' and is stored as 1500, while "abc" becomes 0.
                    sSQL = "" &
                   "Update dispatchl set " &
                   "   address = '" & SqlText(txtAddress.Text) & "', " &
                   "   amountCollected = " & If(IsNumeric(txtAmountCollected.Text), CDbl(txtAmountCollected.Text), 0) & " " &
                   "Where lid = '" & SqlText(lblLid.Text) & "' "
                    bp.RunSQL(sSQL, Session("dbName"))



                End If
            Next

            ' Rebinds from the database so the grid shows exactly what was stored.
            PopulateItems()

            EnableDisableGvList(False)
            btnEditList.Enabled = True
            btnApplyChanges.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Reopens the grid for editing. Apply Changes becomes required again before saving.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
    End Sub

    ''' <summary>
    ''' Switches the grid's address and amount inputs between editable and read-only, changing their
    ''' CSS classes to match. It also toggles column 5 and both ways of adding lines.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)

        For Each gvrrow In gvList.Rows

            Dim txtAddress = TryCast(gvrrow.Cells(0).FindControl("txtAddress"), TextBox)

            Dim txtAmountCollected = TryCast(gvrrow.Cells(0).FindControl("txtAmountCollected"), TextBox)

            txtAddress.Enabled = mEnable
            txtAmountCollected.Enabled = mEnable

            If mEnable = True Then


                txtAddress.CssClass = "gvTextEdit"
                txtAmountCollected.CssClass = "gvTextEdit"

            Else
                txtAddress.CssClass = "gvText"
                txtAmountCollected.CssClass = "gvText"

            End If

        Next

        gvList.Columns(5).Visible = mEnable
        btnAddItem.Visible = mEnable

        txtDrNo.Enabled = mEnable
        btnAddItemByDrNo.Enabled = mEnable

    End Sub


    ''' <summary>
    ''' Adds a staged or document line for each checked row in the search results, then clears the
    ''' search box and rebinds the grid.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click

        For Each gvrrow In gvItemList.Rows

            Dim chkRow As CheckBox = TryCast(gvrrow.Cells(0).FindControl("chkRow"), CheckBox)
            ' Column 1 carries the source number, HTML-decoded because the grid encodes bound
            ' text.
            Dim transNo As String = HttpUtility.HtmlDecode(gvrrow.Cells(1).Text)

            If chkRow.Checked Then
                AddItem(transNo)
            End If

        Next

        txtSearchItem.Text = ""
        PopulateItems()

    End Sub

    ''' <summary>
    ''' Adds a line straight from a typed delivery number. Only deliveries with docType 'Item'
    ''' qualify, and an unknown number adds nothing. The box is cleared either way.
    ''' </summary>
    Protected Sub btnAddItemByDrNo_Click(sender As Object, e As EventArgs) Handles btnAddItemByDrNo.Click
        Dim sSQL As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable

        sSQL = "Select transno From deliveryh where transno = '" & SqlText(Trim(txtDrNo.Text)) & "'    and docType = 'Item' "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        For Each r In dt.Rows

            AddItem(r("transno"))

            Exit For

        Next

        txtDrNo.Text = ""
        PopulateItems()


    End Sub

    ''' <summary>
    ''' Creates dispatch lines for one source number. The number is looked up first among
    ''' deliveries, then among inventory transfers, and at most one line is inserted from each. A
    ''' number present in both tables gives two lines.
    ''' </summary>
    Public Sub AddItem(ByVal mTransNo As String)
        Dim sSQL As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable

        ' Customer data comes from the delivery's customer, with U_ShipToAddress as the starting
        ' address. NULLs are turned into empty strings so Trim and SqlText receive text.
        sSQL = "select  ifnull(d.transNo,'') as transNo, " &
                        "         ifnull(d.customerCode,'') as customerCode, " &
                        "         ifnull(d.customerrefNo,'') as customerrefNo, " &
                        "         ifnull(c.customerName,'') as customerName, " &
                        "         ifnull(c.U_ShipToAddress,'') as address " &
                        "From deliveryh d Left Join customer c on c.code = d.customerCode " &
                        "where d.transNo = '" & SqlText(Trim(mTransNo)) & "' "

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        For Each r In dt.Rows
            ' The line takes its transno from the form. A blank number makes it a staged line for
            ' this branch and user, which a later draft save or post claims.
            sSQL = "" &
                "Insert Into dispatchl ( " &
                " transno, " &
                " brcode, " &
                " deltransno, " &
                " customercode, " &
                " customerrefNo, " &
                " customername, " &
                " address, " &
                " dtAdded, " &
                " usercd, " &
                " amountCollected " &
                " ) Values ( " &
                " '" & SqlText(Trim(txtTransNo.Text)) & "', " &
                " '" & Session("brcode") & "', " &
                " '" & SqlText(mTransNo) & "', " &
                " '" & SqlText(Trim(r("customercode"))) & "', " &
                " '" & SqlText(Trim(r("customerrefNo"))) & "', " &
                " '" & SqlText(Trim(r("customername"))) & "', " &
                " '" & SqlText(Trim(r("address"))) & "', " &
                " now(), " &
                " '" & Session("usercd") & "', " &
                " 0 " &
                " ) "

            bp.RunSQL(sSQL, Session("dbName"))

            Exit For
        Next

        ' Inventory transfers use the destination warehouse as customer code and name, the prfNo
        ' as reference, and the same comma-joined warehouse address as the search.
        sSQL = "SELECT  IFNULL(A.transNo, '') AS transNo, " &
               "         A.toWarehouse as customerCode, " &
               "         A.prfNo as customerrefNo, " &
               "         A.toWarehouse as customerName, " &
               "         IFNULL(CONCAT(CASE WHEN IFNULL(B.streetPOBox, '') = '' THEN '' ELSE CONCAT(B.streetPOBox, ', ') END,
                                    CASE WHEN IFNULL(B.streetNo, '') = '' THEN '' ELSE CONCAT(B.streetNo, ', ') END,
                                    CASE WHEN IFNULL(B.block, '') = '' THEN '' ELSE CONCAT(B.block, ', ') END,
                                    CASE WHEN IFNULL(B.bldngFlrRm, '') = '' THEN '' ELSE CONCAT(B.bldngFlrRm, ', ') END,
                                    CASE WHEN IFNULL(B.city, '') = '' THEN '' ELSE CONCAT(B.city, ', ') END, 
                                    CASE WHEN IFNULL(B.zipCode, '') = '' THEN '' ELSE CONCAT(B.zipCode, ', ') END,
                                    CASE WHEN IFNULL(B.province, '') = '' THEN '' ELSE CONCAT(B.province, ', ') END,
                                    CASE WHEN IFNULL(B.country, '') = '' THEN '' ELSE CONCAT(B.country, ', ') END, 
                                    CASE WHEN IFNULL(B.state, '') = '' THEN '' ELSE CONCAT(B.state, ', ') END,
                                    CASE WHEN IFNULL(B.tin, '') = '' THEN '' ELSE CONCAT(B.tin, ', ') END,
                                    CASE WHEN IFNULL(B.gln, ', ') = '' THEN '' ELSE CONCAT(B.gln, ', ') END ), '') as address FROM inventorytransferh A LEFT JOIN warehouse B ON A.toWarehouse = B.warehouseCode WHERE A.transNo = '" & SqlText(Trim(mTransNo)) & "' "

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        For Each r In dt.Rows
            sSQL = "" &
                "Insert Into dispatchl ( " &
                " transno, " &
                " brcode, " &
                " deltransno, " &
                " customercode, " &
                " customerrefNo, " &
                " customername, " &
                " address, " &
                " dtAdded, " &
                " usercd, " &
                " amountCollected " &
                " ) Values ( " &
                " '" & SqlText(Trim(txtTransNo.Text)) & "', " &
                " '" & Session("brcode") & "', " &
                " '" & SqlText(mTransNo) & "', " &
                " '" & SqlText(Trim(r("customercode"))) & "', " &
                " '" & SqlText(Trim(r("customerrefNo"))) & "', " &
                " '" & SqlText(Trim(r("customername"))) & "', " &
                " '" & SqlText(Trim(r("address"))) & "', " &
                " now(), " &
                " '" & Session("usercd") & "', " &
                " 0 " &
                " ) "

            bp.RunSQL(sSQL, Session("dbName"))

            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the print menu with one entry per active layout for the Dispatch module with
    ''' docType 'I'. Each entry opens the report page with the module id, layout id and URL-encoded
    ''' document number.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim mValue As String = ""

        ' Cleared first because the save paths call this again on the same request, which would
        ' otherwise add every entry twice.
        ulPrint.Controls.Clear()

        sSQL = "SELECT layoutID, " &
               "        layoutName FROM RPTLOUT Where isActive=1 " &
               "     And moduleID = '" & DirectCast(QCore.QAccess.UserAccess.QObjModules.Dispatch, Integer) & "' " &
               "     and docType = 'I' "

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        For Each r In dt.Rows
            ' Each layout becomes a raw list item whose click opens the report in a new window and
            ' returns false, so the '#' link does not navigate.
            mValue = "<li style='padding-6'>" &
                     "       <a class='dropdown-item' href='#' onclick='window.open(" & Chr(34) &
                     "../Reports/PrintReportForm.aspx?m=" & DirectCast(QCore.QAccess.UserAccess.QObjModules.Dispatch, Integer) & "&l=" & r("layoutID") & "&t=" & HttpUtility.UrlEncode(Trim(txtTransNo.Text)) & Chr(34) & "); return false;'> " &
                     "           <div class='dropdown-message small'>" & r("layoutName") & "</div> " &
                     "       </a> " &
                     "       <div class='dropdown-divider'></div> " &
                     " </li> "

            ulPrint.Controls.Add(New LiteralControl(mValue))

        Next

    End Sub
End Class
