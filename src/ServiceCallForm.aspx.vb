Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient

''' <summary>
''' Code-behind for one service call record, kept in the MySQL table servicecall. Session("callID")
''' decides the mode: empty means a blank editable form for a new call, and any other value means
''' that row is loaded read-only. User-defined fields are built as controls from OUDF metadata on
''' every request. Activities and serial lines are child records shown in two grids and added
''' through client-side popups.
''' </summary>
Public Class ServiceCallForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Table ID passed to CustomFields whenever the OUDF metadata is needed: when building,
    ''' loading, clearing, enabling and saving the custom fields. The INSERT and UPDATE statements
    ''' name the serviceCall table literally, so this value does not pick the table they write to.
    ''' </summary>
    Dim g_TableName As String = "servicecall"
    ''' <summary>
    ''' Page_Load calls CreateDBObjects on this instance on every request. ViewData and
    ''' btnSearchCustomer_Click call AddParameter and GetDataSet on it later in the same request, so
    ''' they depend on Load having run first.
    ''' </summary>
    Dim db As New VBDBHelper.VBDBHelper

    ''' <summary>
    ''' Returns "" for any input IsNumeric rejects, so blanks and text show as empty. Otherwise the
    ''' value is formatted with the pattern stored in Session("Q_FormatQty"). For example, if that
    ''' pattern were "{0:N2}", the input "1234.5" would give "1,234.50" under an en-US culture.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim dblValue As Double
        Dim mValue As String

        mValue = ""
        If IsNumeric(iValue) Then
            ' The String-to-Double assignment relies on late-bound conversion and uses the current
            ' culture, the same culture IsNumeric used just above.
            dblValue = iValue
            mValue = String.Format(Session("Q_FormatQty"), dblValue)
        End If
        DisplayQty = mValue
    End Function

    ''' <summary>
    ''' Works the same way as DisplayQty but uses Session("Q_FormatPrice"). ViewData also passes
    ''' numeric custom-field values through it, so those values follow the price format.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As String) As String
        Dim dblValue As Double
        Dim mValue As String

        mValue = ""
        If IsNumeric(iValue) Then
            dblValue = iValue
            mValue = String.Format(Session("Q_FormatPrice"), dblValue)
        End If
        DisplayPrice = mValue
    End Function

    ''' <summary>
    ''' The argument is already a Double, so the caller does any string conversion before this is
    ''' reached. The output pattern comes from Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String
        mValue = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        DisplayPercent = mValue
    End Function

    ''' <summary>
    ''' Init runs before Load, so the login check and the master-page header labels are in place
    ''' before any data access on the page.
    ''' </summary>
    Private Sub ServiceCallForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Service Call")
    End Sub

    ''' <summary>
    ''' The connection helper field is set up on every request, postbacks included, because a new
    ''' page instance is created each time and the event handlers use that field later.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim BasePage As New BasePage
        Dim cnstring As String = BasePage.GetConnection(Session("dbname")).ConnectionString
        db.CreateDBObjects(cnstring, VBDBHelper.VBDBHelper.DbProviders.MySql)

        ' The dropdowns are filled before LoadData because ViewData assigns SelectedValue on them.
        ' PopulateSerials runs last because it reads txtBpCode, which LoadData fills either from
        ' the database or from the session.
        If Not IsPostBack Then
            ' Resets the marker that ViewRecord later sets to "ACTIVITY".
            Session("transType") = ""
            PopulateProblemType()
            PopulateUsers()
            PopulateServiceCallType()
            LoadData()
            PopulateSerials(txtBpCode.Text)
        End If

    End Sub

    ''' <summary>
    ''' Lists only active service call types and adds no "Please Select" entry, so the first active
    ''' type is selected by default. Items are appended without clearing the list, and in the code
    ''' shown this method is called only on the first, non-postback load.
    ''' </summary>
    Private Sub PopulateServiceCallType()
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        sql = "Select servcallTypID,Name from servicecalltype where isActive = 1"
        data = BasePage.GetSQLQuery(sql, Session("dbName"))
        For Each r In data.Rows
            cboServiceCallType.Items.Add(New ListItem(r("Name"), r("servcallTypID")))
        Next
    End Sub

    ''' <summary>
    ''' Dynamic controls have to be created again on every request, including postbacks, for their
    ''' posted values and view state to bind to them. That is why this runs in Init and not only on
    ''' the first load. Without a database name in the session, nothing is built.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub

    ''' <summary>
    ''' Each active OUDF row becomes a div holding a label and one input. The input is a TextBox for
    ''' validationType "N" or a DropDownList for "V". Their IDs are "txtU_" or "cboU_" followed by
    ''' aliasID, and ViewData, ClearFields, EnableFields and btnPost_Click find the controls through
    ''' exactly these IDs. When there are no rows, the UDF cell is hidden and the main cell takes
    ''' the full width.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim data As New DataTable
        Dim mSQL As String = ""
        data = CustomFields(g_TableName)
        If data.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each r In data.Rows

            Dim mDiv As New HtmlGenericControl("div")
            mDiv.ID = "myDiv" & r("aliasID")
            mDiv.Attributes.Add("class", "form-group")

            Dim mCell As New Label
            mCell.ID = "lblU_" & r("aliasID") & ""
            mCell.Text = r("descr")
            ' The label's "For" attribute points at the textbox ID even when the row produces a
            ' dropdown.
            mCell.Attributes.Add("For", "txtU_" & r("aliasID"))
            mDiv.Controls.Add(mCell)

            ' Any validationType other than "N" or "V" gives a div that holds only the label.
            Select Case r("validationType")
                Case "N"
                    Dim mCellText As New TextBox
                    mCellText.ID = "txtU_" & r("aliasID") & ""
                    mCellText.CssClass = "form-control"
                    mCellText.Text = ""
                    ' Example: datatype "D" with structuretype "T" renders an HTML time input.
                    ' Datatype "D" with "D" or any other structuretype renders a date input.
                    ' Datatype "N" renders a number input, and "T" renders a multi-line text box.
                    Select Case r("datatype")
                        Case "A"
                            mCellText.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            mCellText.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            mCellText.Attributes.Add("type", "number")
                        Case "D"
                            Select Case r("structuretype")
                                Case "D"
                                    mCellText.Attributes.Add("type", "Date")
                                Case "T"
                                    mCellText.Attributes.Add("type", "time")
                                Case Else
                                    mCellText.Attributes.Add("type", "Date")
                            End Select
                    End Select
                    mDiv.Controls.Add(mCellText)

                Case "V"
                    Dim mCellCombo As New DropDownList
                    mCellCombo.ID = "cboU_" & r("aliasID")
                    ' The options come from UDF1, matched by the row's tableID and FieldID.
                    PopulateDropDownUDF(mCellCombo, r("tableID"), r("FieldID"))
                    mCellCombo.CssClass = "form-control"
                    mCellCombo.SelectedIndex = 0

                    mDiv.Controls.Add(mCellCombo)
            End Select

            pnlUDF.Controls.Add(mDiv)

        Next
    End Sub

    ''' <summary>
    ''' Clears the list, then adds one item per UDF1 row in indexID order, with descr as the text
    ''' and fldvalue as the value. The list has no blank entry, so the first value is selected
    ''' unless the caller changes it.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        sql = "Select fldvalue, " & "       descr" & " from UDF1" &
            " where tableID='" + tableID + "'" &
            "    and fieldID = '" + fieldID + "'" &
            " Order by indexID "
        data = BasePage.GetSQLQuery(sql, Session("dbName"))
        cboUDF.Items.Clear()
        For Each r In data.Rows
            cboUDF.Items.Add(New ListItem(r("descr"), r("fldvalue")))
        Next

    End Sub

    ''' <summary>
    ''' Returns the active OUDF rows for one table. Callers read aliasID, descr, datatype,
    ''' structureType and validationType from them. Each caller runs its own query, so a single
    ''' postback can query OUDF several times.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        sql = "Select tableID, " &
                "       fieldID, " &
                "       aliasID, " &
                "       descr, " &
                "       datatype, " &
                "       structureType, " &
                "       typeSize, " &
                "       validationType, " &
                "       isActive, " &
                "       notNull " &
                "from OUDF" &
                " Where isActive = 1 " &
                "   and tableID = '" + tableID + "' "
        data = BasePage.GetSQLQuery(sql, Session("dbName"))
        Return data
    End Function

    ''' <summary>
    ''' Uses its own helper instance and the stored procedure SP_S_Users. cboHandledBy gets a
    ''' leading "Please Select" item with value 0, while cboAssignedTo lists only the users, so its
    ''' first user is the default choice. Both lists are cleared first, so calling this again does
    ''' not duplicate entries.
    ''' </summary>
    Public Sub PopulateUsers()
        Dim ds As New DataSet
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim db As New VBDBHelper.VBDBHelper
        Dim cnstring As String = BasePage.GetConnection(Session("dbname")).ConnectionString
        db.CreateDBObjects(cnstring, VBDBHelper.VBDBHelper.DbProviders.MySql)
        ds = db.GetDataSet("SP_S_Users", CommandType.StoredProcedure, ConnectionState.Closed)
        ' The lists are filled only when a DataSet comes back.
        If Not ds Is Nothing Then
            data = ds.Tables(0)
            cboHandledBy.Items.Clear()
            cboAssignedTo.Items.Clear()
            cboHandledBy.Items.Add(New ListItem("Please Select", 0))
            For Each r In data.Rows
                cboHandledBy.Items.Add(New ListItem(r("usernm"), r("userid")))
                cboAssignedTo.Items.Add(New ListItem(r("usernm"), r("userid")))
            Next
        End If
        ds.Dispose()
        db = Nothing
    End Sub

    ''' <summary>
    ''' The leading "Please Select" item has value 0, which ValidateFields rejects, so every saved
    ''' call needs a real problem type.
    ''' </summary>
    Public Sub PopulateProblemType()
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        sql = "select name, " &
            " prblmTypID " &
            "from problemType " &
            "where isactive=1 " &
            "Order by name "
        data = BasePage.GetSQLQuery(sql, Session("dbName"))
        cboProblemType.Items.Clear()
        cboProblemType.Items.Add(New ListItem("Please Select", 0))
        For Each r In data.Rows
            cboProblemType.Items.Add(New ListItem(r("name"), r("prblmTypID")))
        Next
    End Sub

    ''' <summary>
    ''' Leaves the form without saving anything. The session keys stay as they are.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("ServiceCallListForm.aspx")
    End Sub

    ''' <summary>
    ''' Response.Redirect ends the response by default, so the header label code below runs only for
    ''' a logged-in user. The labels are looked up by ID on the master page and overwritten with the
    ''' user, branch and department names from the session and with the given title.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblControl As New Label

        lblControl = Page.Master.FindControl("lblName")
        lblControl.Text = Session("usernm")

        lblControl = Page.Master.FindControl("lblBranch")
        lblControl.Text = Session("brnme")

        lblControl = Page.Master.FindControl("lblDepartment")
        lblControl.Text = Session("departmentName")

        lblControl = Page.Master.FindControl("lblModule")
        lblControl.Text = mTitle
    End Sub

    ''' <summary>
    ''' Chooses the mode from Session("callID"). In new mode the fields are cleared and enabled, any
    ''' customer chosen earlier is restored from the session, and only Post and Cancel are shown. In
    ''' view mode the record is loaded read-only and the follow-up buttons are shown.
    ''' </summary>
    Public Sub LoadData()
        If Trim(Session("callID")) = "" Then
            ClearFields()
            EnableFields(True)
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = False
            btnEdit.Visible = False
            btnAddActivity.Visible = False
            btnAddSerials.Visible = False
            lnkSearchCustomer.Style("display") = "inline"

        Else
            ' EnableFields(False) runs before ViewData, so the read-only address text box is the
            ' visible one when the stored address is loaded.
            EnableFields(False)
            InitializeSession()
            ViewData()
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = True
            btnEdit.Visible = True
            btnAddActivity.Visible = True
            btnAddSerials.Visible = True
            lnkSearchCustomer.Style("display") = "none"
            ' A call status of 2 is treated as closed here: the edit, activity and serial buttons
            ' are hidden. btnPost_Click treats 2 the same way by stamping dtClosed.
            If cboStatus.SelectedValue = 2 Then
                btnEdit.Visible = False
                btnAddActivity.Visible = False
                btnAddSerials.Visible = False
            End If
        End If
        ' Runs in both modes. With an empty callID, both grids are queried for callID ''.
        PopulateItems()
        ' The address list is built only when a customer code is present. In new mode that code
        ' can only come from Session("sBpCode").
        If txtBpCode.Text <> "" Then
            custaddress()
        End If
    End Sub

    ''' <summary>
    ''' Loads the record named by Session("callID") into the fixed controls and the custom-field
    ''' controls. Custom columns are added to the SELECT with null mapped to ''. For example, a date
    ''' field with aliasID "X" adds "ifnull(CAST(U_X as date),'') as U_X,". The cast keeps only the
    ''' date part, to match the date input.
    ''' </summary>
    Public Sub ViewData()
        Dim BasePage As New BasePage
        Dim data As New DataTable
        Dim sql As String = ""
        Dim udfFields As String = ""
        Dim mData As New DataTable

        mData = CustomFields(g_TableName)

        For Each r In mData.Rows
            If r("datatype") = "D" Then
                udfFields += "ifnull(CAST(U_" & r("aliasID") & " as date),'') as U_" & r("aliasID") & ","
            Else
                udfFields += "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If

        Next

        ' The custom column list ends with a comma, so it is placed just before the final
        ' closedByUser column, which needs no trailing comma.
        sql = "select p.callID," &
                "   p.`subject`, " &
                "   p.customerCode, " &
                "   p.customerName, " &
                "   IFNULL(p.customerAddress, '') AS customerAddress, " &
                "   IFNULL(p.collectAmount, 0) AS collectAmount, " &
                "   p.contactCode, " &
                "   ifnull(p.contractID,'')  as contractID, " &
                "   ifnull(p.cntrctDate,'')  as cntrctDate, " &
                "   ifnull(p.resolDate,'')  as resolDate, " &
                "   ifnull(p.resolTime,'')  as resolTime, " &
                "   p.free_1, " &
                "   p.free_2, " &
                "   p.origin, " &
                "   p.`status`, " &
                "   p.priority, " &
                "   p.callType, " &
                "   p.problemTyp, " &
                "   p.assignee, " &
                "   p.descrption, " &
                "   p.technician, " &
                "   p.resolution, " &
                "   p.isQueue, " &
                "   p.Queue, " &
                "   ifnull(p.resolOnDate,'')  as resolOnDate, " &
                "   ifnull(p.resolOnTime,'')  as resolOnTime, " &
                "   ifnull(p.respByDate,'')  as respByDate, " &
                "   ifnull(p.respByTime,'')  as respByTime, " &
                "   ifnull(p.respOnDate,'')  as respOnDate, " &
                "   ifnull(p.respOnTime,'')  as respOnTime, " &
                "   ifnull(p.respAssign,'')  as respAssign, " &
                "   ifnull(p.AssignDate,'')  as AssignDate, " &
                "   ifnull(p.AssignTime,'')  as AssignTime, " &
                "   ifnull(p.isPMS,'0')  as isPMS, " &
                "   p.dtAdded, " &
                "   p.addedByUser, " &
                "   ifnull(p.dtClosed,'')  as dtClosed, " &
                "   ifnull(servcallTypID,0) as  servcallTypID , " + udfFields &
                "   ifnull(p.closedByUser,'')  as closedByUser " &
                "From servicecall p " &
                "Left Join customer C on p.customerCode = C.code " &
                "Where p.callID=@callID"
        ' The ID is bound as a parameter on the shared helper, which the following GetDataSet call
        ' then uses.
        db.AddParameter("callID", Trim(Session("callID")))
        data = db.GetDataSet(sql, CommandType.Text, ConnectionState.Open).Tables(0)
        For Each r In data.Rows
            txtBpCode.Text = r("customerCode")
            txtBpName.Text = r("customerName")
            txtServiceCallCustomerAddress.Text = r("customerAddress")
            cboStatus.SelectedValue = r("status")
            txtContactPerson.Text = r("contactCode")
            txtCallID.Text = r("callID")
            txtTelephone.Text = r("free_1")
            cboPriority.SelectedValue = r("priority")
            txtBpRefNo.Text = r("free_2")
            ' dtAdded and dtClosed are shown only when they parse as dates. dtClosed was mapped to
            ' '' when null, which IsDate rejects, so an open call shows an empty "closed on" box.
            If IsDate(r("dtAdded")) Then
                txtCreatedOn.Text = Format(CDate(r("dtAdded")), "MM/dd/yyyy HH:mm")
            Else
                txtCreatedOn.Text = ""
            End If

            If IsDate(r("dtClosed")) Then
                txtClosedOn.Text = Format(CDate(r("dtClosed")), "MM/dd/yyyy HH:mm")
            Else
                txtClosedOn.Text = ""
            End If
            txtContractNo.Text = r("contractID")
            txtEndDate.Text = r("cntrctDate")
            txtAmountCollect.Text = r("collectAmount")
            txtSubject.Text = r("subject")
            cboOrigin.SelectedValue = r("origin")

            ' isQueue "1" means the call is queued. The "handled by" box is the opposite of the
            ' queue box, so exactly one of the two is checked.
            chkHandleBy.Checked = IIf(r("isQueue") = "1", False, True)
            cboHandledBy.SelectedValue = r("assignee")

            cboProblemType.SelectedValue = r("problemTyp")
            chkQueue.Checked = IIf(r("isQueue") = "1", True, False)
            txtQueue.Text = r("Queue")
            txtTechnician.Text = r("technician")
            txtResponseByDate.Text = r("respByDate")
            txtResponseByTime.Text = r("respByTime")
            txtResponseOnDate.Text = r("respOnDate")
            txtResponseOnTime.Text = r("respOnTime")
            txtResolutionDate.Text = r("resolDate")
            txtResolutionTime.Text = r("resolTime")
            txtResolutionOnDate.Text = r("resolOnDate")
            txtResolutionOnTime.Text = r("resolOnTime")
            txtRemarks.Text = r("descrption")
            txtResolution.Text = r("resolution")
            ' The type list holds only active types. The FindByValue guard stops a stored type
            ' that is no longer listed from being assigned, since setting SelectedValue to a value
            ' that is not in the list raises an exception.
            If cboServiceCallType.Items.FindByValue(CStr(r("servcallTypID"))) IsNot Nothing Then
                cboServiceCallType.SelectedValue = r("servcallTypID")
            End If
            ' isPMS was mapped to '0' when null, so this comparison always has a value to work
            ' with.
            If r("isPMS") = 1 Then
                chkPMS.Checked = True
            Else
                chkPMS.Checked = False
            End If

            ' Copies each custom column into the control that CreateHeaderUDF built during this
            ' request's Init. Text fields get the raw value. Numeric text fields are formatted
            ' through DisplayPrice. Dropdowns are set only when the stored value is one of their
            ' options.
            For Each x As DataRow In mData.Rows
                If Trim(udfFields) = "" Then
                    udfFields = "ifnull(U_" & x("aliasID") & ",'') as U_" & x("aliasID") & ","
                Else
                    udfFields &= "ifnull(U_" & x("aliasID") & ",'') as U_" & x("aliasID") & ","
                End If
                If x("dataType") = "A" Or x("dataType") = "T" Then
                    Select Case x("validationType")
                        Case "N"
                            Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & x("aliasID")), TextBox)
                            txtText.Text = r("U_" & x("aliasID"))
                        Case "V"
                            Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & x("aliasID")), DropDownList)
                            If cboUDFText.Items.FindByValue(CStr(r("U_" & x("aliasID")))) IsNot Nothing Then
                                cboUDFText.SelectedValue = r("U_" & x("aliasID"))
                            End If
                    End Select
                ElseIf x("dataType") = "N" Then
                    Select Case x("validationType")
                        Case "N"
                            Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & x("aliasID")), TextBox)
                            txtText.Text = DisplayPrice(r("U_" & x("aliasID")))
                        Case "V"
                            Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & x("aliasID")), DropDownList)
                            If cboUDFText.Items.FindByValue(CStr(r("U_" & x("aliasID")))) IsNot Nothing Then
                                cboUDFText.SelectedValue = r("U_" & x("aliasID"))
                            End If
                    End Select
                ElseIf x("dataType") = "D" Then
                    Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & x("aliasID")), TextBox)
                    txtText.Text = r("U_" & x("aliasID"))
                End If
            Next

            ' The query selects a single callID, and the loop stops after the first row so the
            ' form never mixes values from several rows.
            Exit For

        Next
    End Sub

    ''' <summary>
    ''' Puts the form back into blank new-call state. Each combo goes back to its first item, both
    ''' child grids are bound to nothing so they render empty, and every custom text box is emptied
    ''' and every custom dropdown is reset to its first option.
    ''' </summary>
    Public Sub ClearFields()

        txtAmountCollect.Text = ""
        txtBpCode.Text = ""
        txtBpName.Text = ""
        cboStatus.SelectedIndex = 0
        txtContactPerson.Text = ""
        txtCallID.Text = ""
        txtTelephone.Text = ""
        cboPriority.SelectedIndex = 0
        txtBpRefNo.Text = ""
        txtCreatedOn.Text = ""
        txtClosedOn.Text = ""
        txtContractNo.Text = ""
        txtEndDate.Text = ""
        txtAmountCollect.Text = ""
        txtSubject.Text = ""
        cboOrigin.SelectedIndex = 0
        chkHandleBy.Checked = False
        cboHandledBy.SelectedIndex = 0
        cboProblemType.SelectedIndex = 0
        chkQueue.Checked = False
        txtQueue.Text = ""
        cboCallType.SelectedIndex = 0
        ' Only the editable address list is emptied. The read-only address text box keeps its
        ' text, but EnableFields(True) hides it in new mode.
        cboServiceCallCustomerAddress.Items.Clear()
        txtTechnician.Text = ""
        txtResponseByDate.Text = ""
        txtResponseByTime.Text = ""
        txtResolutionDate.Text = ""
        txtResolutionTime.Text = ""
        txtRemarks.Text = ""
        txtResolution.Text = ""
        chkPMS.Checked = False
        gvList.DataSource = Nothing
        gvList.DataBind()
        gvList2.DataSource = Nothing
        gvList2.DataBind()

        Dim data As New DataTable
        data = CustomFields(g_TableName)

        For Each r In data.Rows
            Select Case r("validationType")
                Case "N"
                    Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                    txtText.Text = ""
                Case "V"
                    Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                    cboUDFText.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Several fields stay disabled in every mode: the customer code and name, the call ID, the
    ''' timestamps, the contract number and end date, the queue controls and the response and
    ''' resolution times. They are filled only by the search popups or from the database. All other
    ''' fields follow mEnable.
    ''' </summary>
    Public Sub EnableFields(mEnable As Boolean)
        txtBpCode.Enabled = False
        txtBpName.Enabled = False
        cboStatus.Enabled = mEnable
        txtContactPerson.Enabled = mEnable
        txtCallID.Enabled = False
        txtTelephone.Enabled = mEnable
        cboPriority.Enabled = mEnable
        txtBpRefNo.Enabled = mEnable
        txtCreatedOn.Enabled = False
        txtClosedOn.Enabled = False
        txtContractNo.Enabled = False
        txtEndDate.Enabled = False
        txtAmountCollect.Enabled = mEnable
        txtSubject.Enabled = mEnable
        cboOrigin.Enabled = mEnable
        chkHandleBy.Enabled = mEnable
        cboHandledBy.Enabled = mEnable
        cboProblemType.Enabled = mEnable
        chkQueue.Enabled = False
        txtQueue.Enabled = False
        cboProblemSubType.Enabled = mEnable
        cboCallType.Enabled = mEnable
        txtTechnician.Enabled = mEnable
        txtResponseByDate.Enabled = False
        txtResponseByTime.Enabled = False
        txtResponseOnDate.Enabled = False
        txtResponseOnTime.Enabled = False
        txtResolutionDate.Enabled = False
        txtResolutionTime.Enabled = False
        txtRemarks.Enabled = mEnable
        txtResolution.Enabled = mEnable
        chkPMS.Enabled = mEnable
        cboServiceCallType.Enabled = mEnable

        ' The address has two controls that swap. Editing shows the dropdown that custaddress
        ' fills. Viewing shows the text box that ViewData fills.
        If mEnable = True Then
            cboServiceCallCustomerAddress.Enabled = mEnable
            cboServiceCallCustomerAddress.Visible = True
            txtServiceCallCustomerAddress.Visible = False
        Else
            cboServiceCallCustomerAddress.Enabled = mEnable
            cboServiceCallCustomerAddress.Visible = False
            txtServiceCallCustomerAddress.Visible = True
        End If

        Dim data As New DataTable
        data = CustomFields(g_TableName)

        ' Custom controls follow mEnable and are found through the same ID scheme as in
        ' CreateHeaderUDF. Rows with any other validationType have no input, so nothing is done
        ' for them.
        For Each r In data.Rows
            Select Case r("validationType")
                Case "N"
                    Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                    txtText.Enabled = mEnable
                Case "V"
                    Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                    cboUDFText.Enabled = mEnable
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Saves the form. A blank Session("callID") produces an INSERT and any other value an UPDATE.
    ''' The statement runs only after ValidateFields passes and every numeric custom field has
    ''' parsed. Afterwards the page switches to view mode, reloads the record from the database and
    ''' sends alerts.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim mSQL As String = ""
        Dim BasePage As New BasePage
        If ValidateFields() = True Then
            mSQL = ""
            ' contractID is written unquoted-escaped, so any non-numeric text is replaced with 0
            ' first. For example, an empty box becomes "0".
            If Not IsNumeric(txtContractNo.Text) Then
                txtContractNo.Text = 0
            End If
            If Trim(Session("callID")) = "" Then
                Dim udfFields = ""
                Dim udfValues = ""
                Dim mData = New DataTable
                mData = CustomFields(g_TableName)
                ' The column list and the value list are built in the same OUDF row order, so the
                ' Nth U_ column receives the Nth value. Every entry ends with a comma because both
                ' lists are placed directly before addedByUser.
                For Each r In mData.Rows
                    If Trim(udfFields) = "" Then
                        udfFields = "U_" & r("aliasID") & ","
                    Else
                        udfFields &= "U_" & r("aliasID") & ","
                    End If

                    If r("dataType") = "A" Or r("dataType") = "T" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                If Trim(udfValues) = "" Then
                                    udfValues = "'" + Trim(Replace(txtText.Text, "'", "''")) + "',"
                                Else
                                    udfValues += "'" + Trim(Replace(txtText.Text, "'", "''")) + "',"
                                End If
                            Case "V"
                                Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                If Trim(udfValues) = "" Then
                                    udfValues = "'" + Trim(Replace(cboUDFText.SelectedValue, "'", "''")) + "',"
                                Else
                                    udfValues += "'" + Trim(Replace(cboUDFText.SelectedValue, "'", "''")) + "',"
                                End If
                        End Select
                    ElseIf r("dataType") = "N" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                ' A numeric custom field must parse. For example, "1,500" passes
                                ' IsNumeric under en-US, CDbl turns it into 1500, and '1500' is
                                ' stored. An empty box fails IsNumeric, so numeric custom fields
                                ' cannot be left blank: the post stops with a popup before any SQL
                                ' runs.
                                If IsNumeric(txtText.Text) Then
                                    If Trim(udfValues) = "" Then
                                        udfValues = "'" + CStr(CDbl(txtText.Text)) + "',"
                                    Else
                                        udfValues += "'" + CStr(CDbl(txtText.Text)) + "',"
                                    End If
                                Else
                                    ' Apostrophes are removed from the field description because
                                    ' ShowPopupMessage puts the text inside a single-quoted
                                    ' JavaScript string.
                                    ShowPopupMessage("Please enter a valid numeric value for " + Replace(r("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                If IsNumeric(cboUDFText.SelectedValue) Then
                                    If Trim(udfValues) = "" Then
                                        udfValues = "'" + CStr(CDbl(cboUDFText.SelectedValue)) + "', "
                                    Else
                                        udfValues += "'" + CStr(CDbl(cboUDFText.SelectedValue)) + "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " + Replace(r("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    ElseIf r("dataType") = "D" Then

                        Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                        ' A blank date is written as SQL null rather than '', which a date column
                        ' would not accept as a date.
                        If txtText.Text.Trim = "" Then
                            udfValues += " null,"
                        Else
                            udfValues += "'" + Trim(Replace(txtText.Text, "'", "''")) + "',"
                        End If
                    End If
                Next
                ' The contract date, the resolution and response times and the closing fields are
                ' always inserted as null, isQueue as 'N' and Queue as ''. dtAdded is taken from
                ' the server clock. internalSN and itemCode are bound later through the
                ' @internalSN and @itemCode parameters, filled from Session("sSerialNo") and
                ' Session("sItemCode").
                mSQL = "Insert Into serviceCall ( " &
                       "  `subject`, " &
                       "   customerCode, " &
                       "   customerName, " &
                       "   customerAddress, " &
                       "   collectAmount, " &
                       "   contactCode, " &
                       "   contractID, " &
                       "   cntrctDate, " &
                       "   resolDate, " &
                       "   resolTime, " &
                       "   free_1, " &
                       "   free_2, " &
                       "   origin, " &
                       "   `status`, " &
                       "   priority, " &
                       "   callType, " &
                       "   problemTyp, " &
                       "   assignee, " &
                       "   descrption, " &
                       "   technician, " &
                       "   resolution, " &
                       "   isQueue, " &
                       "   Queue, " &
                       "   resolOnDate, " &
                       "   resolOnTime, " &
                       "   respByDate, " &
                       "   respByTime, " &
                       "   respOnDate, " &
                       "   respOnTime, " &
                       "   respAssign, " &
                       "   AssignDate, " &
                       "   AssignTime, " &
                       "   isPMS, " &
                        "   dtClosed, " &
                        "   closedByUser, " &
                        "   dtAdded, " &
                        " servcallTypID, internalSN, itemCode, " & udfFields &
                       "   addedByUser ) values (" &
                       "   '" + Replace(txtSubject.Text, "'", "''") + "', " &
                       "   '" + Replace(txtBpCode.Text, "'", "''") + "', " &
                       "   '" + Replace(txtBpName.Text, "'", "''") + "', " &
                       "   '" + Replace(cboServiceCallCustomerAddress.SelectedValue, "'", "''") + "', " &
                       "   '" + Replace(txtAmountCollect.Text, "'", "''") + "', " &
                       "   '" + Replace(txtContactPerson.Text, "'", "''") + "', " &
                       "   '" + txtContractNo.Text + "', " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   '" + Replace(txtTelephone.Text, "'", "''") + "', " &
                       "   '" + Replace(txtBpRefNo.Text, "'", "''") + "', " &
                       "   '" + Replace(cboOrigin.SelectedValue, "'", "''") + "', " &
                       "   '" + Replace(cboStatus.SelectedValue, "'", "''") + "', " &
                       "   '" + Replace(cboPriority.SelectedValue, "'", "''") + "', " &
                       "   '" + Replace(cboCallType.SelectedValue, "'", "''") + "', " &
                       "   '" + Replace(cboProblemType.SelectedValue, "'", "''") + "', " &
                       "   '" + Replace(cboHandledBy.Text, "'", "''") + "', " &
                       "   '" + Replace(txtRemarks.Text, "'", "''") + "', " &
                       "   '" + Replace(txtTechnician.Text, "'", "''") + "', " &
                       "   '" + Replace(txtResolution.Text, "'", "''") + "', " &
                       "   'N', " &
                       "   '', " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   null, " &
                       "   '" & IIf(chkPMS.Checked = True, "1", "0") & "', " &
                       "   null, " &
                       "   null, " &
                       "   now(), " &
                       "   '" & Replace(cboServiceCallType.SelectedValue, "'", "''") & "', @internalSN, @itemCode, " & udfValues &
                       "   '" & Session("usercd") & "' " &
                       ")"
            Else
                ' The UPDATE writes every editable column again, along with the custom columns as
                ' "U_alias = value," pairs. The same parsing rules apply as for the insert, and a
                ' non-numeric value aborts the save the same way.
                Dim udfValues = ""

                Dim mData = New DataTable
                mData = CustomFields(g_TableName)
                For Each r In mData.Rows
                    If r("dataType") = "A" Or r("dataType") = "T" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                If Trim(udfValues) = "" Then
                                    udfValues = "U_" & r("aliasID") & " = " & "'" & Trim(Replace(txtText.Text, "'", "''")) & "',"
                                Else
                                    udfValues &= "U_" & r("aliasID") & " = " & "'" & Trim(Replace(txtText.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                If Trim(udfValues) = "" Then
                                    udfValues = "U_" & r("aliasID") & " = " & "'" & Trim(Replace(cboUDFText.SelectedValue, "'", "''")) & "',"
                                Else
                                    udfValues &= "U_" & r("aliasID") & " = " & "'" & Trim(Replace(cboUDFText.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf r("dataType") = "N" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                If IsNumeric(txtText.Text) Then
                                    If Trim(udfValues) = "" Then
                                        udfValues = "U_" & r("aliasID") & " = " & "'" & CDbl(txtText.Text) & "',"
                                    Else
                                        udfValues &= "U_" & r("aliasID") & " = " & "'" & CDbl(txtText.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " + Replace(r("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cboUDFText As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                If IsNumeric(cboUDFText.SelectedValue) Then
                                    If Trim(udfValues) = "" Then
                                        udfValues = "U_" & r("aliasID") & " = " & "'" & CDbl(cboUDFText.SelectedValue) & "', "
                                    Else
                                        udfValues &= "U_" & r("aliasID") & " = " & "'" & CDbl(cboUDFText.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " + Replace(r("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    ElseIf r("dataType") = "D" Then

                        Dim txtText As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                        If txtText.Text.Trim = "" Then
                            udfValues += "U_" & r("aliasID") & " = null,"
                        Else
                            udfValues += "U_" & r("aliasID") & " = " & "'" & Trim(Replace(txtText.Text, "'", "''")) & "',"
                        End If

                    End If
                Next
                ' The custom-field assignments sit between AssignTime and isPMS, so their trailing
                ' commas are absorbed. A status of 2 stamps dtClosed and closedByUser. Any other
                ' status sets both to null, so reopening a call clears its closing stamp. assignee
                ' takes cboHandledBy.Text, which for a list control is the selected value.
                mSQL = "Update serviceCall " &
                       "Set    `subject` = '" + Replace(txtSubject.Text, "'", "''") + "', " &
                       "   customerCode = '" + Replace(txtBpCode.Text, "'", "''") + "', " &
                       "   customerName = '" + Replace(txtBpName.Text, "'", "''") + "' , " &
                       "   customerAddress = '" + Replace(cboServiceCallCustomerAddress.SelectedValue, "'", "''") + "' , " &
                       "   collectAmount = '" + Replace(txtAmountCollect.Text, "'", "''") + "' , " &
                       "   contactCode = '" + Replace(txtContactPerson.Text, "'", "''") + "', " &
                       "   contractID = '" + txtContractNo.Text + "', " &
                       "   cntrctDate = null, " &
                       "   resolDate = null, " &
                       "   resolTime = null, " &
                       "   free_1 = '" + Replace(txtTelephone.Text, "'", "''") + "', " &
                       "   free_2 = '" + Replace(txtBpRefNo.Text, "'", "''") + "', " &
                       "   origin = '" + Replace(cboOrigin.SelectedValue, "'", "''") + "', " &
                       "   `status` = '" + Replace(cboStatus.SelectedValue, "'", "''") + "', " &
                       "   priority = '" + Replace(cboPriority.SelectedValue, "'", "''") + "', " &
                       "   callType = '" + Replace(cboCallType.SelectedValue, "'", "''") + "', " &
                       "   problemTyp = '" + Replace(cboProblemType.SelectedValue, "'", "''") + "', " &
                       "   assignee = '" + Replace(cboHandledBy.Text, "'", "''") + "', " &
                       "   descrption = '" + Replace(txtRemarks.Text, "'", "''") + "', " &
                       "   technician = '" + Replace(txtTechnician.Text, "'", "''") + "', " &
                       "   resolution = '" + Replace(txtResolution.Text, "'", "''") + "', " &
                       "   isQueue = 'N', " &
                       "   Queue = '', " &
                       "   resolOnDate = null, " &
                       "   resolOnTime = null, " &
                       "   respByDate = null, " &
                       "   respByTime = null, " &
                       "   respOnDate = null, " &
                       "   respOnTime = null, " &
                       "   respAssign = null, " &
                       "   AssignDate = null, " &
                       "   AssignTime = null, " & udfValues &
                       "   isPMS = '" & IIf(chkPMS.Checked = True, "1", "0") & "', " &
                       "   dtClosed = " & IIf(cboStatus.SelectedValue = 2, "now()", "null") & ", " &
                       "   closedByUser = " & IIf(cboStatus.SelectedValue = 2, "'" & Session("usercd") & "'", "null") & ", " &
                       "   dtLastModified  = now(), " &
                       "   lastModifiedByUser = '" & Session("usercd") & "', " &
                       " servcallTypID =  '" & Replace(cboServiceCallType.SelectedValue, "'", "''") & "' " &
                       "Where callID = '" & Session("callID") & "' "
            End If
            Try
                ' Both parameters are passed on every save, but only the INSERT text contains
                ' their placeholders.
                RunQuery(mSQL, New MySqlParameter("@internalSN", Trim(Session("sSerialNo"))), New MySqlParameter("@itemCode", Trim(Session("sItemCode"))))
                ' After an insert, the callID session value is still blank, so the new ID is read
                ' back as the highest callID added by the current user. That ID makes ViewData and
                ' the child grids show the saved row.
                If Not IsNumeric(Session("callID")) Then
                    Dim data As New DataTable
                    mSQL = "SElect callID from serviceCall " & "where addedbyUser='" & Session("usercd") & "' order by callID desc limit 1 "
                    data = BasePage.GetSQLQuery(mSQL, Session("dbName"))

                    For Each r In data.Rows
                        Session("callID") = r("callID")
                    Next
                End If
                ' This mirrors the view-mode branch of LoadData. ViewData reloads from the
                ' database, so the form shows the stored values, including the formatted custom
                ' fields, rather than what was typed.
                EnableFields(False)
                ViewData()
                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = False
                btnClose.Visible = False
                btnAddNew.Visible = True
                btnAddActivity.Visible = True
                btnAddSerials.Visible = True
                lnkSearchCustomer.Style("display") = "none"
                PopulateItems()
                btnEdit.Visible = True
                If cboStatus.SelectedValue = 2 Then
                    btnEdit.Visible = False
                    btnAddActivity.Visible = False
                    btnAddSerials.Visible = False
                End If
                ' Runs after ViewData, so txtCallID holds the saved ID that the alert text refers
                ' to.
                InsertAlertNotif(txtCallID.Text)
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
            Catch ex As Exception
                ' Any failure from the statement or from the reload ends up here. Apostrophes are
                ' stripped so the message fits inside the JavaScript string.
                ShowPopupMessage("An issue occurred:" + Replace(ex.Message, "'", ""), "Not Saved! - Error")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Checks only the customer and the problem type, stopping at the first failure with one popup.
    ''' Problem type "0" is the placeholder from PopulateProblemType, compared numerically through
    ''' late binding. An empty amount is set to 0 as a side effect, so the insert receives '0'.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtBpCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If

        If Trim(txtBpName.Text) = "" Then
            ShowPopupMessage("Please enter an customer name.", "No Customer Selected")
            Return False
        End If

        If cboProblemType.SelectedValue = 0 Then
            ShowPopupMessage("Please select a problem type.", "No Subject")
            Return False
        End If

        If txtAmountCollect.Text = "" Then
            txtAmountCollect.Text = 0
        End If
        Return True
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("ServiceCallListForm.aspx")
    End Sub

    ''' <summary>
    ''' Registers one script block calling the client function AlertMessage. Both arguments go
    ''' inside single quotes, which is why callers strip apostrophes. ScriptManager emits only the
    ''' first block registered under a given type and key, so a second "Alert" in the same request
    ''' would not show.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert",
"AlertMessage('" + messageHeading + "', '" + message + "');", True)
    End Sub

    ''' <summary>
    ''' Starts a new call from view mode. Clearing callID makes btnPost_Click take the INSERT path.
    ''' InitializeSession forgets the earlier serial and customer selection, so the new form starts
    ''' without a customer.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("callID") = ""
        InitializeSession()
        ClearFields()
        EnableFields(True)
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnAddActivity.Visible = False
        btnAddSerials.Visible = False
        lnkSearchCustomer.Style("display") = "inline"
    End Sub

    Protected Sub btnAddActivity_Click(sender As Object, e As EventArgs) Handles btnAddActivity.Click
    End Sub

    ''' <summary>
    ''' Enables editing of the loaded call. EnableFields(True) has just hidden the address text box,
    ''' so custaddress selects the stored address only if it still appears in the customer's address
    ''' list. Any exception while filling that list is caught and ignored.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnAddActivity.Visible = True
        btnAddSerials.Visible = True
        Try
            custaddress()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the address dropdown for txtBpCode from three sources, in order: customeraddress
    ''' rows, then the customer's ship-to address, then the bill-to address. Blank values are
    ''' skipped. A value already in the list is not added again, because ListItem equality compares
    ''' both text and value; for example, a ship-to address equal to a customeraddress row appears
    ''' once.
    ''' </summary>
    Public Sub custaddress()
        Dim BasePage As New BasePage
        Dim data As New DataTable
        Dim sql As String = ""

        sql = " SELECT IFNULL(Address, '') AS  Address " &
                    "   FROM customeraddress " &
                    "WHERE CardCode = @code "

        data = GetQueryTable(sql, New MySqlParameter("@code", txtBpCode.Text))
        cboServiceCallCustomerAddress.Items.Clear()
        For Each x As DataRow In data.Rows
            If Not x("Address") = "" Then
                If cboServiceCallCustomerAddress.Items.Contains(New ListItem(x("Address"), x("Address"))) Then
                Else
                    cboServiceCallCustomerAddress.Items.Add(New ListItem(x("Address"), x("Address")))
                End If
            End If
        Next
        sql = " SELECT IFNULL(U_ShipToAddress, '') AS  U_ShipToAddress " &
                    " FROM customer " &
                    "WHERE code = @code "

        data = GetQueryTable(sql, New MySqlParameter("@code", txtBpCode.Text))

        For Each x As DataRow In data.Rows
            If Not x("U_ShipToAddress") = "" Then
                If cboServiceCallCustomerAddress.Items.Contains(New ListItem(x("U_ShipToAddress"), x("U_ShipToAddress"))) Then
                Else
                    cboServiceCallCustomerAddress.Items.Add(New ListItem(x("U_ShipToAddress"), x("U_ShipToAddress")))
                End If
            End If
        Next

        sql = " SELECT IFNULL(U_BillToAddress, '') AS U_BillToAddress  " &
                    " FROM customer " &
                    "WHERE code = @code "

        data = GetQueryTable(sql, New MySqlParameter("@code", txtBpCode.Text))
        For Each x As DataRow In data.Rows
            If Not x("U_BillToAddress") = "" Then
                If cboServiceCallCustomerAddress.Items.Contains(New ListItem(x("U_BillToAddress"), x("U_BillToAddress"))) Then
                Else
                    cboServiceCallCustomerAddress.Items.Add(New ListItem(x("U_BillToAddress"), x("U_BillToAddress")))
                End If
            End If
        Next

        ' Which branch runs depends on which address control EnableFields left visible. In view
        ' mode the stored address is assigned directly. In edit mode it is assigned only if the
        ' list contains it; otherwise the first address stays selected.
        If txtServiceCallCustomerAddress.Visible = True Then
            cboServiceCallCustomerAddress.SelectedValue = txtServiceCallCustomerAddress.Text
        ElseIf txtServiceCallCustomerAddress.Visible = False Then
            If cboServiceCallCustomerAddress.Items.FindByValue(txtServiceCallCustomerAddress.Text) IsNot Nothing Then
                cboServiceCallCustomerAddress.SelectedValue = txtServiceCallCustomerAddress.Text
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the keys that carry a serial, item, customer and PMS choice between requests.
    ''' Session("callID") is left alone.
    ''' </summary>
    Public Sub InitializeSession()
        Session("sSerialNo") = ""
        Session("sItemCode") = ""
        Session("sItemName") = ""
        Session("sBpCode") = ""
        Session("sBpName") = ""
        Session("isPMS") = ""
    End Sub

    ''' <summary>
    ''' Restores the customer chosen before the page was reloaded. Session("isPMS") can hold a
    ''' Boolean from SaveSession; Trim turns it into "True" or "False", and the assignment converts
    ''' that text back to Boolean.
    ''' </summary>
    Public Sub GetSession()
        txtBpCode.Text = Session("sBpCode")
        txtBpName.Text = Session("sBpName")
        If Trim(Session("isPMS")) = "" Then
            chkPMS.Checked = False
        Else
            chkPMS.Checked = Session("isPMS")
        End If
    End Sub

    ''' <summary>
    ''' Stores the current customer, call ID and PMS flag under the same keys that GetSession and
    ''' LoadData read.
    ''' </summary>
    Public Sub SaveSession()
        Session("sBpCode") = Trim(txtBpCode.Text)
        Session("sBpName") = Trim(txtBpName.Text)
        Session("callID") = Trim(txtCallID.Text)
        Session("isPMS") = chkPMS.Checked
    End Sub

    ''' <summary>
    ''' Searches the active equipment cards of the current customer whose item name or code contains
    ''' the search text. For each card, the subquery picks the contract on the ctr1 line for the
    ''' same item and serial that has no termination date, preferring the latest end date and then
    ''' the highest line, and reports 0 when none exists. The popup is reopened on the client after
    ''' the postback.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        sql = "select IFNULL(e.itemName, '') as itmnme, " &
                "        IFNULL(e.itemCode, '') as itmcode, " &
                "        IFNULL(e.manufSN, '') as manufSN, " &
                "        IFNULL(e.internalSN, '') as serialNo, " &
                "        ifnull((select contractID " &
                "                from ctr1 " &
                "                Where itemcode = e.itemcode  " & vbTab & vbTab & vbTab & vbTab & "    and internalSN = e.internalSN " &
                "                    and termDate is null " &
                "  " & vbTab & vbTab & vbTab & "    Order by enddate desc, line desc " & vbTab & vbTab & vbTab & "    Limit 1) ,0) as contractID " &
                " From equipmentcard e" &
                " where (e.itemName like '%" + Replace(Trim(txtSearchItem.Text), "'", "''") + "%' " &
                "        or e.itemCode like '%" + Replace(Trim(txtSearchItem.Text), "'", "''") + "%') " &
                "   and e.isactive = 1 " &
                "   and e.customerCode='" + Replace(txtBpCode.Text, "'", "''") + "'" &
                " Order by e.itemName "
        data = BasePage.GetSQLQuery(sql, Session("dbName"))
        gvItemList.DataSource = data
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup",
"ShowSearchItem();", True)
    End Sub
    ''' <summary>
    ''' Cells are read by position, so the grid's column order must match these indexes. Only the
    ''' contract number is used. HtmlDecode undoes the encoding that bound fields apply when they
    ''' render.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged
        Dim itmcode As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(0).Text)
        Dim itmnme As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(1).Text)
        Dim custmrcode As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(2).Text)
        Dim serialNo As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(3).Text)
        Dim contractID As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(4).Text)
        txtContractNo.Text = contractID
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "HidePop",
"HideSearchItem();", True)

    End Sub
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""

        Dim searchString As String = ""
        If Not Trim(txtSearchCustomer.Text) = "" Then
            Dim searchText As String = Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''")
            searchString = "AND (customerCode like '%" + searchText + "%'  OR  custmrName like '%" + searchText + "%' )"
        End If
        db.AddParameter("@searchString", searchString)
        data = db.GetDataSet("searchCustomerEquipment", CommandType.StoredProcedure, ConnectionState.Open).Tables(0)
        gvCustomerList.DataSource = data
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup",
"ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Takes the chosen customer's code and name from the grid cells, then builds the address list
    ''' the same way custaddress does but without selecting an entry. If that fails, a popup appears
    ''' and the method returns before the serial list is refreshed and before the search popup is
    ''' hidden.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim custmrcode As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim custmrName As String = gvCustomerList.SelectedRow.Cells(1).Text

        txtBpCode.Text = HttpUtility.HtmlDecode(custmrcode)
        txtBpName.Text = HttpUtility.HtmlDecode(custmrName)
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        Try
            sql = " SELECT  IFNULL(Address, '') AS  Address " &
                    "   FROM customeraddress " &
                    "WHERE CardCode = @code "

            data = GetQueryTable(sql, New MySqlParameter("@code", txtBpCode.Text))
            cboServiceCallCustomerAddress.Items.Clear()
            For Each x As DataRow In data.Rows
                If Not x("Address") = "" Then
                    If cboServiceCallCustomerAddress.Items.Contains(New ListItem(x("Address"), x("Address"))) Then
                    Else
                        cboServiceCallCustomerAddress.Items.Add(New ListItem(x("Address"), x("Address")))
                    End If
                End If
            Next

            sql = " SELECT IFNULL(U_ShipToAddress, '') AS  U_ShipToAddress " &
                    " FROM customer " &
                    "WHERE code = @code "

            data = GetQueryTable(sql, New MySqlParameter("@code", txtBpCode.Text))

            For Each x As DataRow In data.Rows
                If Not x("U_ShipToAddress") = "" Then
                    If cboServiceCallCustomerAddress.Items.Contains(New ListItem(x("U_ShipToAddress"), x("U_ShipToAddress"))) Then
                    Else
                        cboServiceCallCustomerAddress.Items.Add(New ListItem(x("U_ShipToAddress"), x("U_ShipToAddress")))
                    End If
                End If
            Next
            sql = " SELECT IFNULL(U_BillToAddress, '') AS U_BillToAddress  " &
                    " FROM customer " &
                    "WHERE code = @code "

            data = GetQueryTable(sql, New MySqlParameter("@code", txtBpCode.Text))
            For Each x As DataRow In data.Rows
                If Not x("U_BillToAddress") = "" Then
                    If cboServiceCallCustomerAddress.Items.Contains(New ListItem(x("U_BillToAddress"), x("U_BillToAddress"))) Then
                    Else
                        cboServiceCallCustomerAddress.Items.Add(New ListItem(x("U_BillToAddress"), x("U_BillToAddress")))
                    End If
                End If
            Next
        Catch ex As Exception
            ShowPopupMessage("An issue occurred:" + Replace(ex.Message, "'", ""), "Error")
            Exit Sub
        End Try
        ' Reads the code cell again without HtmlDecode. This is the value that PopulateSerials
        ' matches against equipmentcard.customerCode.
        PopulateSerials(gvCustomerList.SelectedRow.Cells(0).Text)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop",
        "HideSearchCustomer();", True)

    End Sub

    ''' <summary>
    ''' Binds the activities of Session("callID") to gvList, turning status 0, 1 and 2 into Open,
    ''' Pending and Closed. Any other status has no matching CASE branch and comes out null. It then
    ''' binds the call's serial lines from servicecall_l to gvList2.
    ''' </summary>
    Public Sub PopulateItems()
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        sql = "select  " +
              "  p.dtAdded," +
              "    u.usernm," +
              "    p.schedDate," +
              "    (case p.status" +
              " when 0  then 'Open'" +
              " when 1  then 'Pending'" +
              " when 2  then 'Closed'" +
              " end) as status," +
              "    p.activityID" +
              " From Activity p" +
              " Left Join Users u on p.AttendUser = u.userID" +
              " Where p.callID='" & Trim(Session("callID")) & "'"
        data = BasePage.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = data
        gvList.DataBind()
        sql = " SELECT  dtAdded, " +
            " internalSN, " +
            " itemCode, " +
            " itemName " +
            " FROM servicecall_l " +
            " WHERE callID='" & Trim(Session("callID")) & "'"
        data = BasePage.GetSQLQuery(sql, Session("dbName"))
        gvList2.DataSource = data
        gvList2.DataBind()


    End Sub

    ''' <summary>
    ''' Adds an activity to the current call from the edit popup. Each validation failure writes
    ''' lblNote and registers ShowEditPop, so the popup reappears with the message after the
    ''' postback. Date and time are checked separately and then parsed together; for example, a time
    ''' of "2:30 PM" ends in "14:30:00" in the stored yyyy-MM-dd HH:mm:ss text.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Dim mSQL As String = ""
        Dim BasePage As New BasePage
        Dim data As New DataTable
        If Not IsDate(txtSchedule.Text) Then
            lblNote.Text = "Please enter a valid schedule date."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop",
                 "ShowEditPop();", True)
            Exit Sub
        ElseIf Not IsDate(txtScheduleTime.Text) Then
            lblNote.Text = "Please enter a valid schedule time."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop",
            "ShowEditPop();", True)
            Exit Sub
        End If

        Dim schedDate = DateTime.Parse(txtSchedule.Text + " " + txtScheduleTime.Text).ToString("yyyy-MM-dd HH:mm:ss")



        ' "0" is treated as "no technician selected".
        If cboAssignedTo.SelectedValue = "0" Then
            lblNote.Text = "Please select a technician."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop",
                "ShowEditPop();", True)
            Exit Sub
        End If
        ' The activity takes its problem type and service call type from the parent call's
        ' dropdowns and is always inserted with isActive 1.
        mSQL = "Insert Into Activity (" &
               "   callID, " &
               "   CardCode, " &
               "   schedDate, " &
               "   details, " &
               "   problemTyp, " &
               "   priority, " &
               "   AttendUser, " &
               "   `status`, " &
               "   isActive, " &
               "   dtAdded, " &
               "   addedByUser, " &
               "   servcallTypID" &
               " ) values (" &
               "   '" & Session("callID") & "', " &
               "   '" & Replace(txtBpCode.Text, "'", "''") & "', " &
               "   '" & schedDate & "', " &
               "   '" & Replace(txtDetials.Text, "'", "''") & "', " &
               "   '" & Replace(cboProblemType.SelectedValue, "'", "''") & "', " &
               "   '" & Replace(cboActivityPriority.SelectedValue, "'", "''") & "', " &
               "   '" & Replace(cboAssignedTo.SelectedValue, "'", "''") & "', " &
               "   '" & Replace(cboActivityStatus.SelectedValue, "'", "''") & "', " &
               "   1, " &
               "   now(), " &
               "   '" & Session("usercd") & "', " &
               "   '" & Replace(cboServiceCallType.SelectedValue, "'", "''") & "' " &
               ")"
        Try
            BasePage.RunSQL(mSQL, Session("dbName"))
            cboAssignedTo.SelectedIndex = 0
            txtDetials.Text = ""
            cboActivityPriority.SelectedIndex = 0
            txtSchedule.Text = ""
            cboActivityStatus.SelectedIndex = 0
            ' Redirecting to the same URL loads the page as a fresh GET. The non-postback path in
            ' Page_Load then reopens the same call from Session("callID") and refreshes the
            ' activity grid.
            Response.Redirect(Request.Url.AbsoluteUri)
        Catch ex As Exception
            ShowPopupMessage("An issue occurred:" + Replace(ex.Message, "'", ""), "Not Saved! - Error")
        End Try

    End Sub

    ''' <summary>
    ''' Adds an equipment card to the call's serial lines. "0" is the "Select Serial" placeholder
    ''' that PopulateSerials puts first. The card's serial, item code and item name are copied into
    ''' servicecall_l instead of being referenced, and the page is reloaded as in btnSaveEdit_Click.
    ''' </summary>
    Protected Sub btnSaveEdit2_Click(sender As Object, e As EventArgs) Handles btnSaveEdit2.Click
        Dim data As New DataTable
        Dim mSQL As String = ""
        Dim BasePage As New BasePage
        Dim data2 As New DataTable
        If cboSSerials.SelectedValue = "0" Then
            lblNote2.Text = "Please select a  valid serial no."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop",
                 "ShowEditPop2();", True)
            Exit Sub

        End If

        mSQL = " SELECT DISTINCT  IFNULL(internalSN, '') AS internalSN, " &
                " IFNULL(itemCode, '') AS itemCode, " &
                " IFNULL(itemName, '') AS itemName  " &
                " FROM equipmentcard " &
                    " WHERE " &
                    " insID = '" & Replace(cboSSerials.SelectedValue, "'", "''") & "'  "

        data = BasePage.GetSQLQuery(mSQL, Session("dbName"))

        For Each r In data.Rows
            mSQL = "Insert Into servicecall_l (" &
                    "   callID, " &
                    "   internalSN, " &
                    "   itemCode, " &
                    "   itemName, " &
                    "   dtAdded, " &
                    "   addedByUser" &
                    " ) values (" &
                    "   '" & Session("callID") & "', " &
                    "   '" & Replace(r("internalSN"), "'", "''") & "', " &
                    "   '" & Replace(r("itemCode"), "'", "''") & "', " &
                    "   '" & Replace(r("itemName"), "'", "''") & "', " &
                    " NOW(), " &
                    "   '" & Session("usercd") & "' " &
                    ")"
        Next

        Try
            BasePage.RunSQL(mSQL, Session("dbName"))
            cboAssignedTo.SelectedIndex = 0
            txtDetials.Text = ""
            cboActivityPriority.SelectedIndex = 0
            txtSchedule.Text = ""
            cboActivityStatus.SelectedIndex = 0
            Response.Redirect(Request.Url.AbsoluteUri)
        Catch ex As Exception
            ShowPopupMessage("An issue occurred:" + Replace(ex.Message, "'", ""), "Not Saved! - Error")
        End Try
    End Sub

    ''' <summary>
    ''' The LinkButton's CommandArgument is split on ";" and the first part is stored as the
    ''' activity ID. Together with transType "ACTIVITY", this is what the session carries when the
    ''' client-side activity popup opens.
    ''' </summary>
    Protected Sub ViewRecord(sender As Object, e As EventArgs)
        Dim mSQL As String = ""
        Dim BasePage As New BasePage
        Dim mLink As LinkButton = TryCast(TryCast(sender, Web.UI.WebControls.LinkButton), Web.UI.WebControls.LinkButton)
        Dim words As String() = mLink.CommandArgument.ToString().Split(New Char() {";"c})
        Dim commandArgument As String = ""
        commandArgument = words(0)
        Session("transType") = "ACTIVITY"
        Session("activityID") = commandArgument
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "ShowActivityPop", "ShowActivityPop();", True)
    End Sub

    ''' <summary>
    ''' Lists the customer's equipment cards that are not yet attached to the call. Because the two
    ''' NOT IN tests are joined with OR, a card stays in the list unless both its item code and its
    ''' serial already appear among the lines. For example, if the lines contain item A with serial
    ''' 2, a card for item A with serial 1 is still listed. The option text is "serial -- item" and
    ''' the option value is insID.
    ''' </summary>
    Public Sub PopulateSerials(ByVal customerCode As String)
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""

        Dim data2 As New DataTable
        Dim sql2 As String = ""
        sql = " SELECT  insID, " &
             " IFNULL(itemCode, '') AS itemCode, " &
             " IFNULL(internalSN, '') AS internalSN " &
             " FROM equipmentcard " &
             " WHERE customerCode = @customerCode " &
             " AND (itemCode Not IN " &
             " (SELECT IFNULL(itemCode, '') AS itemCode " &
             " FROM servicecall_l WHERE callID = @callID) " &
             " OR internalSN Not IN " &
             " (SELECT IFNULL(internalSN, '') AS internalSN " &
             " FROM servicecall_l WHERE callID = @callID)) "
        data = GetQueryTable(sql, New MySqlParameter("@customerCode", customerCode),
                             New MySqlParameter("@callID", Convert.ToString(Session("callID"))))
        cboSSerials.Items.Clear()
        cboSSerials.Items.Add(New ListItem("Select Serial", "0"))
        For Each r In data.Rows
            cboSSerials.Items.Add(New ListItem(r("internalSN") + " -- " + (r("itemCode")), r("insID")))
        Next

        ' Copies the customer name into the serial popup.
        txtSCustomer.Text = txtBpName.Text

    End Sub

    ''' <summary>
    ''' Fills the item code and item name boxes of the serial popup from the card with this insID.
    ''' Both boxes are emptied first, so an unknown insID leaves them blank. The popup is registered
    ''' again because the postback re-renders the page.
    ''' </summary>
    Public Sub PopulateEquipmentCard(ByVal insID As String)
        Dim data As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""

        Dim data2 As New DataTable
        Dim sql2 As String = ""

        sql = " SELECT DISTINCT  IFNULL(itemCode, '') AS itemCode, " &
             " IFNULL(itemName, '') AS itemName  " &
             " FROM equipmentcard " &
                 " WHERE " &
                    " insID = @insID  "
        data = GetQueryTable(sql, New MySqlParameter("@insID", insID))
        txtSItemCode.Text = ""
        txtSItemName.Text = ""
        For Each r In data.Rows
            txtSItemCode.Text = r("itemCode")
            txtSItemName.Text = r("itemName")
        Next
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop",
        "ShowEditPop2();", True)
    End Sub

    ''' <summary>
    ''' The CommandArgument is matched against itemCode, so every line of the current call with that
    ''' item code is deleted. The redirect then reloads the page so both grids refresh.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mSQL As String = ""
        Dim BasePage As New BasePage
        Dim lnkRemove As LinkButton = TryCast(TryCast(sender, Web.UI.WebControls.LinkButton), Web.UI.WebControls.LinkButton)
        Dim commandArgument As String = ""
        commandArgument = lnkRemove.CommandArgument.ToString()
        Dim insID As String = commandArgument

        mSQL = " DELETE " &
             " FROM servicecall_l " &
             " WHERE itemCode = @itemCode " &
             " AND callID = @callID"
        RunQuery(mSQL, New MySqlParameter("@itemCode", insID),
                 New MySqlParameter("@callID", Convert.ToString(Session("callID"))))
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Opens a separate connection for each call and binds the given parameters. DataAdapter.Fill
    ''' opens and closes the connection itself, and the Using blocks release the command and the
    ''' connection even when the query fails.
    ''' </summary>
    Private Function GetQueryTable(ByVal sql As String, ByVal ParamArray parameters As MySqlParameter()) As DataTable
        Dim BasePage As New BasePage
        Dim data As New DataTable
        Using cn As New MySqlConnection(BasePage.GetConnection(Session("dbName")).ConnectionString)
            Using cmd As New MySqlCommand(sql, cn)
                cmd.Parameters.AddRange(parameters)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(data)
                End Using
            End Using
        End Using
        Return data
    End Function

    ''' <summary>
    ''' Unlike Fill, ExecuteNonQuery needs an open connection, so it is opened explicitly here. The
    ''' connection is closed again when the Using block ends.
    ''' </summary>
    Private Sub RunQuery(ByVal sql As String, ByVal ParamArray parameters As MySqlParameter())
        Dim BasePage As New BasePage
        Using cn As New MySqlConnection(BasePage.GetConnection(Session("dbName")).ConnectionString)
            Using cmd As New MySqlCommand(sql, cn)
                cmd.Parameters.AddRange(parameters)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each change of the serial dropdown reloads the item details for the chosen insID.
    ''' </summary>
    Protected Sub cboSSerials_OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSSerials.SelectedIndexChanged
        PopulateEquipmentCard(cboSSerials.SelectedValue)
    End Sub

    ''' <summary>
    ''' Writes one alert row for each user returned by the apptemp1/users join with WtmCode 102, all
    ''' with the same subject, the text "&lt;transno&gt; - Scheduled." and the current user as
    ''' sender. The module ID and type codes are fixed literals. If no user matches, nothing is
    ''' written.
    ''' </summary>
    Public Sub InsertAlertNotif(ByVal transno As String)
        Dim data As New DataTable
        Dim data2 As New DataTable
        Dim BasePage As New BasePage
        Dim sql As String = ""
        Dim strMessage As String = ""
        Dim subject As String = ""
        Dim mModuleID As String = ""
        subject = "Service Call"
        strMessage = transno + " - Scheduled."
        mModuleID = "65"
        sql = "SELECT b.usercd 
                     FROM apptemp1 a
                     JOIN users b ON a.UserID = b.userid 
                     AND a.WtmCode = 102 "
        data2 = BasePage.GetSQLQuery(sql, Session("dbname"))
        For Each r In data2.Rows
            sql = "Insert Into alertnotification(AlertType,
                                                       Priority,
                                                       Subject,
                                                       UserText,
                                                       fromUsercd,
                                                       dtAdded,
                                                       isOpened,
                                                       toUserCd,
                                                       IsActive,
                                                       fromModuleID,
                                                       transNo,
                                                       wddCode)VALUES('M',
                                                                      'M',
                                                                      '" + subject + "',
                                                                      '" + strMessage + "',
                                                                      '" & Session("usercd") & "',
                                                                      now(),
                                                                      0,
                                                                      '" & r("usercd") & "',
                                                                      1,
                                                                      '" & mModuleID & "',
                                                                      '" & transno & "',
                                                                      0)"
            BasePage.RunSQL(sql, Session("dbname"))
        Next


    End Sub
End Class
