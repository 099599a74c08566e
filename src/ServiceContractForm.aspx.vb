' Runs a web form that creates, views and edits one service contract row in the octr table, with
' its covered-item lines in CTR1 and read-only lists of linked service calls. The session value
' ContractID sets the mode: empty means a new contract that btnPost_Click inserts, otherwise
' ViewData loads the row and a post updates it. On first load the dropdowns are filled before
' LoadData, because ViewData selects values in them. PopulateItems, PopulateServiceCall and
' PopulatePMS key on txtContractNo, so they run after ViewData sets it. The customer and item
' pickers are popups opened and closed by client script calls registered through ScriptManager,
' and every SQL statement is built as text with values escaped by EscapeSql or by doubling quotes.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Net.Mail
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.Web
Imports System.Web.UI

Imports VBDBHelper
Imports System.Data
Imports System.Data.Common
Imports MySql.Data
Imports MySql.Data.MySqlClient


Partial Public Class ServiceContractForm
    Inherits System.Web.UI.Page

#Region "Control Codes"

    ''' <summary>
    ''' Runs at Init, before Load, so a visitor with no user code in the session is sent to login
    ''' before any query in Page_Load runs.
    ''' </summary>
    Private Sub ServiceContractForm_Init(sender As Object, e As EventArgs) Handles Me.Init


        InitiatePageDisplay("Service Contract")

    End Sub

    ''' <summary>
    ''' Only the first request builds the lists and loads data. On postback the controls keep their
    ''' items and values through view state, so reloading here would discard what the user typed.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then

            Session("transType") = ""
            ' The three dropdowns are filled before LoadData because ViewData sets SelectedValue
            ' on them, and a list control rejects a value that is not among its items.
            PopulateWarrantyTemplate()
            PopulateUsers()
            ' An empty code yields only the blank entry plus any contacts stored with an empty
            ' customer code. The list is refilled when a customer is picked or a contract is
            ' loaded.
            PopulateBPContact("")
            LoadData()
        Else
            ' Runs the client function ShowTab after every postback. The key STab keeps it to one
            ' registration per request.
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "STab", "ShowTab();", True)

        End If


    End Sub

    ''' <summary>
    ''' Fills the template dropdown with the names of active templates, using each name as both the
    ''' text and the value.
    ''' </summary>
    Sub PopulateWarrantyTemplate()
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        ' The union adds a row with an empty name. Sorted by name it comes first, so index 0 is
        ' the blank choice that ClearFields selects. UNION without ALL also drops duplicate names.
        mSQL = "(select '' as TmpltName) union (select TmpltName from contracttemplate where isactive=1) Order by TmpltName "


        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))

        cboTemplate.Items.Clear()
        For Each mRow In oTable.Rows

            cboTemplate.Items.Add(New ListItem(mRow("TmpltName"), mRow("TmpltName")))

        Next
    End Sub

    ''' <summary>
    ''' Fills the handled-by dropdown with active users, showing the user name and using the user id
    ''' as the value.
    ''' </summary>
    Sub PopulateUsers()
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        mSQL = "select userid, " & _
               " usernm " & _
               "from users where inactive=0 " & _
               "Order by usernm "


        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))

        cboHandledBy.Items.Clear()
        ' The blank first entry has value 0, so a contract with no handler stores Owner as '0'.
        ' ClearFields picks this entry with SelectedIndex 0.
        cboHandledBy.Items.Add(New ListItem("", 0))
        For Each mRow In oTable.Rows

            cboHandledBy.Items.Add(New ListItem(mRow("usernm"), mRow("userid")))

        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the contact list for one customer code and loses any earlier selection. ViewData
    ''' reselects the stored contact afterwards, while the customer picker leaves the blank entry
    ''' chosen.
    ''' </summary>
    Sub PopulateBPContact(ByVal bpcode As String)
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        mSQL = "select contactID, " & _
               " name " & _
               "from customercontact where customerCode = '" & EscapeSql(bpcode) & "' "


        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))

        cboContactPerson.Items.Clear()
        ' The blank entry's value 0 is what CntctCode receives when no contact is chosen.
        cboContactPerson.Items.Add(New ListItem("", 0))
        For Each mRow In oTable.Rows

            cboContactPerson.Items.Add(New ListItem(mRow("name"), mRow("contactID")))

        Next
    End Sub

    ''' <summary>
    ''' Leaves without posting the header. Item lines added through the item picker were already
    ''' inserted and stay in CTR1.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Redirect("ServiceContractListForm.aspx")

    End Sub

    ''' <summary>
    ''' Fills the master page's header labels from session values and sets the module label to
    ''' mTitle. An unset user code compares equal to Nothing and sends the request to login.
    ''' Response.Redirect with one argument ends the response, so the label code does not run in
    ''' that case.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim mLabel As New Label
        mLabel = Page.Master.FindControl("lblName")
        mLabel.Text = Session("usernm")
        mLabel = Page.Master.FindControl("lblBranch")
        mLabel.Text = Session("brnme")
        mLabel = Page.Master.FindControl("lblDepartment")
        mLabel.Text = Session("departmentName")
        mLabel = Page.Master.FindControl("lblModule")
        mLabel.Text = mTitle

    End Sub

    ''' <summary>
    ''' Picks new-contract or view mode, sets which buttons show, then binds the three grids.
    ''' </summary>
    Sub LoadData()


        ' An unset session value compares equal to the empty string, so a visit with no chosen
        ' contract opens a blank form.
        If Session("ContractID") = "" Then
            ClearFields()
            ' In new mode the fields are editable, only Post and Cancel show, and the customer
            ' search link is visible. Item lines cannot be added until the contract is saved and
            ' Edit is pressed.
            EnableFields(True)
            GetSession()


            btnPost.Visible = True
            btnCancel.Visible = True

            btnPrint.Visible = False
            btnClose.Visible = False

            btnAddNew.Visible = False
            btnEdit.Visible = False
            btnAddItem.Visible = False
            EnableDisableItemLines(False)
            lnkSearchCustomer.Style("display") = "inline"
        Else
            ' In view mode the fields are read-only, ViewData fills them, and Add New and Edit are
            ' the only actions offered.
            EnableFields(False)
            InitializeSession()
            ViewData()
            btnPost.Visible = False
            btnCancel.Visible = False

            btnPrint.Visible = False
            btnClose.Visible = False

            btnAddNew.Visible = True
            btnEdit.Visible = True
            btnAddItem.Visible = False
            EnableDisableItemLines(False)
            lnkSearchCustomer.Style("display") = "none"
        End If
        ' The grids are bound after the branch because they query by txtContractNo, which ViewData
        ' sets. In new mode that box is empty, so the grids look up contract ''.
        PopulateItems()
        PopulateServiceCall()
        PopulatePMS()
        ' Repeated after binding. The calls inside the branches worked on the grid rows from
        ' before the rebind, and the fresh rows need locking too.
        EnableDisableItemLines(False)

    End Sub

    ''' <summary>
    ''' Copies the one octr row chosen by the session contract ID into the form controls. A flag
    ''' stored as 'Y' checks its box and any other value clears it. Dates that parse are shown as
    ''' MM/dd/yyyy, the text ValidateFields and btnPost_Click parse back, and a date that does not
    ''' parse leaves its box unchanged.
    ''' </summary>
    Sub ViewData()

        Dim oList As New BasePage
        Dim pTable As New DataTable
        Dim mSQL As String = ""

        mSQL = "select   " & _
" `ContractID`,   " & _
" `CstmrCode`,   " & _
" `CstmrName`,   " & _
" `CntctCode`,   " & _
" `Owner`,   " & _
" `Status`,   " & _
" `CntrcTmplt`,   " & _
" `CntrcType`,   " & _
" `Renewal`,   " & _
" `RemindVal`,   " & _
" `RemindUnit`,   " & _
" `Duration`,   " & _
" `StartDate`,   " & _
" `EndDate`,   " & _
" `ResponsVal`,   " & _
" `ResponsUnt`,   " & _
" `Descriptio`,   " & _
" `SrcDocType`,   " & _
" `DocNum`,   " & _
" `MonEnabled`,   " & _
" `TueEnabled`,   " & _
" `WedEnabled`,   " & _
" `ThuEnabled`,   " & _
" `FriEnabled`,   " & _
" `SatEnabled`,   " & _
" `SunEnabled`,   " & _
" `MonStart`,   " & _
" `MonEnd`,   " & _
" `TueStart`,   " & _
" `TueEnd`,   " & _
" `WedStart`,   " & _
" `WedEnd`,   " & _
" `ThuStart`,   " & _
" `ThuEnd`,   " & _
" `FriStart`,   " & _
" `FriEnd`,   " & _
" `SatStart`,   " & _
" `SatEnd`,   " & _
" `SunStrart`,   " & _
" `SunEnd`,   " & _
" `InclParts`,   " & _
" `InclWork`,   " & _
" `InclTravel`,   " & _
" `Attachment`,   " & _
" `CreateDate`,   " & _
" `Remarks1`,   " & _
" `Remarks2`,   " & _
" `RemindFlg`,   " & _
" `CTR1Count`,   " & _
" `DocEntry`,   " & _
" `RemTmDays`,   " & _
" `ResTmHours`,   " & _
" `InclHldays`,   " & _
" `SrvcType`,   " & _
" `TermDate`,   " & _
" `ResponseV`,   " & _
" `ResponseU`,   " & _
" `AtcEntry`,   " & _
" `Transfered`,   " & _
" `Instance`,   " & _
" `BPType`,   " & _
" `OwnerCode`,   " & _
" `isActive`,   " & _
" `dtAdded`,   " & _
" `addedByuser`,   " & _
" `dtLastModified`,   " & _
" `lastModifiedByuser`,   " & _
" `dtDeleted`,   " & _
" `deletedByuser`,   " & _
" `pmsVisit`,   " & _
" `pmxNoofVisit` " & _
"From octr e Where e.ContractID='" & EscapeSql(Trim(Session("contractID"))) & "'"

        pTable = oList.GetSQLQuery(mSQL, Session("dbName"))

        ' Only the first row is used, because the loop exits after one pass. If no row matches,
        ' every control keeps its current value.
        For Each mRow In pTable.Rows
            txtBpCode.Text = mRow("CstmrCode")
            txtBPName.Text = mRow("CstmrName")
            txtDescription.Text = mRow("Descriptio")
            txtContractTemplateRemarks.Text = mRow("Remarks1")
            txtRemarks.Text = mRow("Remarks2")
            cboVisit.SelectedValue = mRow("pmsVisit")
            txtVisit.Text = mRow("pmxNoofVisit")
            txtContractNo.Text = mRow("ContractID")
            ' Contacts are reloaded for this customer before one is selected. FindByValue guards
            ' the selection, so a contact that no longer exists leaves the blank entry selected
            ' instead of throwing.
            PopulateBPContact(Convert.ToString(mRow("CstmrCode")))
            If cboContactPerson.Items.FindByValue(Convert.ToString(mRow("CntctCode"))) IsNot Nothing Then
                cboContactPerson.SelectedValue = Convert.ToString(mRow("CntctCode"))
            End If

            If IsDate(mRow("StartDate")) Then
                txtStartDate.Text = Format(CDate(mRow("StartDate")), "MM/dd/yyyy")
            End If
            If IsDate(mRow("EndDate")) Then
                txtEndDate.Text = Format(CDate(mRow("EndDate")), "MM/dd/yyyy")
            End If

            If IsDate(mRow("TermDate")) Then
                txtTerminationDate.Text = Format(CDate(mRow("TermDate")), "MM/dd/yyyy")
            End If
            ' These selections expect the stored codes to be present in the dropdowns, which is
            ' why Page_Load fills the lists before LoadData runs.
            cboServiceType.SelectedValue = mRow("SrvcType")
            cboContractType.SelectedValue = mRow("CntrcType")
            cboTemplate.SelectedValue = mRow("CntrcTmplt")
            txtResponseTime.Text = mRow("ResponseV")
            cboResponseTime.SelectedValue = mRow("ResponseU")
            txtResolutionTime.Text = mRow("ResponsVal")
            cboResolutionTime.SelectedValue = mRow("ResponsUnt")
            cboStatus.SelectedValue = mRow("status")
            ' owner holds the user id that PopulateUsers uses as each item's value.
            cboHandledBy.SelectedValue = mRow("owner")
            If mRow("renewal") = "Y" Then
                chkRenewal.Checked = True
            Else
                chkRenewal.Checked = False
            End If
            txtReminder.Text = mRow("RemindVal")
            cboReminder.SelectedValue = mRow("RemindUnit")
            txtActiveItems.Text = mRow("CTR1Count")
            If mRow("MonEnabled") = "Y" Then
                chkMonday.Checked = True
            Else
                chkMonday.Checked = False
            End If
            If mRow("TueEnabled") = "Y" Then
                chkTuesday.Checked = True
            Else
                chkTuesday.Checked = False

            End If
            If mRow("WedEnabled") = "Y" Then
                chkWednesday.Checked = True
            Else
                chkWednesday.Checked = False

            End If
            If mRow("ThuEnabled") = "Y" Then
                chkThursday.Checked = True
            Else
                chkThursday.Checked = False

            End If
            If mRow("FriEnabled") = "Y" Then
                chkFriday.Checked = True
            Else
                chkFriday.Checked = False

            End If
            If mRow("SatEnabled") = "Y" Then
                chkSaturday.Checked = True
            Else
                chkSaturday.Checked = False

            End If
            If mRow("SunEnabled") = "Y" Then
                chkSunday.Checked = True
            Else
                chkSunday.Checked = False

            End If
            ' Times are shown as stored. btnPost_Click removes colons before saving, so '08:30'
            ' comes back as '0830'.
            txtMondayStart.Text = mRow("MonStart")
            txtMondayEnd.Text = mRow("MonEnd")
            txtTuesdayStart.Text = mRow("TueStart")
            txtTuesdayEnd.Text = mRow("TueEnd")
            txtWednesdayStart.Text = mRow("WedStart")
            txtWednesdayend.Text = mRow("WedEnd")
            txtThursdayStart.Text = mRow("ThuStart")
            txtThursdayEnd.Text = mRow("ThuEnd")
            txtFridayStart.Text = mRow("FriStart")
            txtFridayEnd.Text = mRow("FriEnd")
            txtSaturdayStart.Text = mRow("SatStart")
            txtSaturdayEnd.Text = mRow("SatEnd")
            txtSundayStart.Text = mRow("SunStrart")
            txtSundayEnd.Text = mRow("SunEnd")
            If mRow("InclParts") = "Y" Then
                chkParts.Checked = True
            Else
                chkParts.Checked = False

            End If
            If mRow("InclWork") = "Y" Then
                chkLabor.Checked = True
            Else
                chkLabor.Checked = False

            End If
            If mRow("InclTravel") = "Y" Then
                chkTravel.Checked = True
            Else
                chkTravel.Checked = False

            End If
            If mRow("InclHldays") = "Y" Then
                chkHoliday.Checked = True
            Else
                chkHoliday.Checked = False

            End If


            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets every editable header control to empty, unchecked or the first list entry. For the
    ''' template, handler and contact lists, index 0 is the blank entry their populate methods add
    ''' first.
    ''' </summary>
    Sub ClearFields()
        txtBpCode.Text = ""
        txtBPName.Text = ""
        cboContactPerson.SelectedIndex = 0
        txtTelephone.Text = ""
        txtDescription.Text = ""
        cboVisit.SelectedIndex = 0
        txtVisit.Text = ""
        txtContractNo.Text = ""
        txtStartDate.Text = ""
        txtEndDate.Text = ""
        txtTerminationDate.Text = ""
        cboServiceType.SelectedIndex = 0
        cboContractType.SelectedIndex = 0
        cboTemplate.SelectedIndex = 0
        txtResponseTime.Text = ""
        cboResponseTime.SelectedIndex = 0
        txtResolutionTime.Text = ""
        cboResolutionTime.SelectedIndex = 0
        cboStatus.SelectedIndex = 0
        cboHandledBy.SelectedIndex = 0
        chkRenewal.Checked = False
        txtReminder.Text = ""
        cboReminder.SelectedIndex = 0
        txtActiveItems.Text = ""
        txtRemarks.Text = ""
        txtContractTemplateRemarks.Text = ""
        chkMonday.Checked = False
        chkTuesday.Checked = False
        chkWednesday.Checked = False
        chkThursday.Checked = False
        chkFriday.Checked = False
        chkSaturday.Checked = False
        chkSunday.Checked = False
        txtMondayStart.Text = ""
        txtMondayEnd.Text = ""
        txtTuesdayStart.Text = ""
        txtTuesdayEnd.Text = ""
        txtWednesdayStart.Text = ""
        txtWednesdayend.Text = ""
        txtThursdayStart.Text = ""
        txtThursdayEnd.Text = ""
        txtFridayStart.Text = ""
        txtFridayEnd.Text = ""
        txtSaturdayStart.Text = ""
        txtSaturdayEnd.Text = ""
        txtSundayStart.Text = ""
        txtSundayEnd.Text = ""
        chkParts.Checked = False
        chkLabor.Checked = False
        chkTravel.Checked = False
        chkHoliday.Checked = False

    End Sub

    ''' <summary>
    ''' Sets whether the header controls can be edited. Customer code and name, contract number,
    ''' active-item count and template remarks stay disabled whatever mEnable is. The customer comes
    ''' only from the search popup, and the other three are filled from stored data.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)

        txtBpCode.Enabled = False
        txtBPName.Enabled = False
        cboContactPerson.Enabled = mEnable
        txtTelephone.Enabled = mEnable
        txtDescription.Enabled = mEnable
        cboVisit.Enabled = mEnable
        txtVisit.Enabled = mEnable
        txtContractNo.Enabled = False
        txtStartDate.Enabled = mEnable
        txtEndDate.Enabled = mEnable
        txtTerminationDate.Enabled = mEnable
        cboServiceType.Enabled = mEnable
        cboContractType.Enabled = mEnable
        cboTemplate.Enabled = mEnable
        txtResponseTime.Enabled = mEnable
        cboResponseTime.Enabled = mEnable
        txtResolutionTime.Enabled = mEnable
        cboResolutionTime.Enabled = mEnable
        cboStatus.Enabled = mEnable
        cboHandledBy.Enabled = mEnable
        chkRenewal.Enabled = mEnable
        txtReminder.Enabled = mEnable
        cboReminder.Enabled = mEnable
        txtActiveItems.Enabled = False
        chkMonday.Enabled = mEnable
        chkTuesday.Enabled = mEnable
        chkWednesday.Enabled = mEnable
        chkThursday.Enabled = mEnable
        chkFriday.Enabled = mEnable
        chkSaturday.Enabled = mEnable
        chkSunday.Enabled = mEnable
        txtMondayStart.Enabled = mEnable
        txtMondayEnd.Enabled = mEnable
        txtTuesdayStart.Enabled = mEnable
        txtTuesdayEnd.Enabled = mEnable
        txtWednesdayStart.Enabled = mEnable
        txtWednesdayend.Enabled = mEnable
        txtThursdayStart.Enabled = mEnable
        txtThursdayEnd.Enabled = mEnable
        txtFridayStart.Enabled = mEnable
        txtFridayEnd.Enabled = mEnable
        txtSaturdayStart.Enabled = mEnable
        txtSaturdayEnd.Enabled = mEnable
        txtSundayStart.Enabled = mEnable
        txtSundayEnd.Enabled = mEnable
        chkParts.Enabled = mEnable
        chkLabor.Enabled = mEnable
        chkTravel.Enabled = mEnable
        chkHoliday.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtContractTemplateRemarks.Enabled = False


    End Sub

    ''' <summary>
    ''' Saves the header. It validates, inserts a new octr row or updates the one in
    ''' Session("ContractID"), writes the editable item lines, then reloads and puts the form back
    ''' in view mode. A database error is caught and shown in a popup, and the form stays in edit
    ''' mode for another try.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPost.Click

        Dim oList As New BasePage
        Dim mSQL As String

        If ValidateFields() = True Then

            mSQL = ""
            ' Dates are parsed into nullable values. ValidateFields already requires start and
            ' end, but the termination date may be blank, in which case it becomes SQL null.
            Dim mStartDate As Date?
            If IsDate(txtStartDate.Text) Then
                mStartDate = CDate(txtStartDate.Text)
            Else
                mStartDate = Nothing
            End If
            Dim mEndDate As Date?
            If IsDate(txtEndDate.Text) Then
                mEndDate = CDate(txtEndDate.Text)
            Else
                mEndDate = Nothing
            End If
            Dim mTermDate As Date?
            If IsDate(txtTerminationDate.Text) Then
                mTermDate = CDate(txtTerminationDate.Text)
            Else
                mTermDate = Nothing
            End If
            ' Inserts when no contract is loaded. Date text is reformatted to yyyy-MM-dd, time
            ' '08:30' becomes '0830', and a checked box becomes 'Y'. RemindFlg repeats the renewal
            ' flag, CTR1Count starts at '0' and isActive at '1'. Numbers pass through CDbl, which
            ' gets a number because ValidateFields put 0 in any non-numeric box.
            If Session("ContractID") = "" Then
            mSQL = "Insert Into octr (" & _
              "   `CstmrCode`," & _
              "    `CstmrName`," & _
              "    `CntctCode`," & _
              "    `Owner`," & _
              "    `Status`," & _
              "    `CntrcTmplt`," & _
              "    `CntrcType`," & _
              "    `Renewal`," & _
              "    `RemindVal`," & _
              "    `RemindUnit`," & _
              "    `StartDate`," & _
              "    `EndDate`," & _
              "    `ResponsVal`," & _
              "    `ResponsUnt`," & _
              "    `Descriptio`," & _
              "    `MonEnabled`," & _
              "    `TueEnabled`," & _
              "    `WedEnabled`," & _
              "    `ThuEnabled`," & _
              "    `FriEnabled`," & _
              "    `SatEnabled`," & _
              "    `SunEnabled`," & _
              "    `MonStart`," & _
              "    `MonEnd`," & _
              "    `TueStart`," & _
              "    `TueEnd`," & _
              "    `WedStart`," & _
              "    `WedEnd`," & _
              "    `ThuStart`," & _
              "    `ThuEnd`," & _
              "    `FriStart`," & _
              "    `FriEnd`," & _
              "    `SatStart`," & _
              "    `SatEnd`," & _
              "    `SunStrart`," & _
              "    `SunEnd`," & _
              "    `InclParts`," & _
              "    `InclWork`," & _
              "    `InclTravel`," & _
              "    `Remarks1`," & _
              "    `Remarks2`," & _
              "    `RemindFlg`," & _
              "    `CTR1Count`," & _
              "    `InclHldays`," & _
              "    `SrvcType`," & _
              "    `TermDate`," & _
              "    `ResponseV`," & _
              "    `ResponseU`," & _
             "    `isActive`," & _
              "    `dtAdded`," & _
              "    `addedByuser`," & _
              "    `pmsVisit`," & _
              "    `pmxNoofVisit` " & _
              ") Values (  " & _
              " '" & EscapeSql(Trim(txtBpCode.Text)) & "', " & _
                                   "   '" & EscapeSql(Trim(txtBPName.Text)) & "', " & _
                                   "   '" & EscapeSql(Trim(cboContactPerson.SelectedValue)) & "', " & _
                                   "   '" & EscapeSql(Trim(cboHandledBy.SelectedValue)) & "', " & _
                                   "   '" & EscapeSql(Trim(cboStatus.SelectedValue)) & "', " & _
                                   "   '" & EscapeSql(Trim(cboTemplate.SelectedValue)) & "', " & _
                                   "   '" & EscapeSql(Trim(cboContractType.SelectedValue)) & "', " & _
                                   "   '" & IIf(chkRenewal.Checked, "Y", "N") & "', " & _
                                   "   '" & CDbl(txtReminder.Text) & "', " & _
                                   "   '" & EscapeSql(Trim(cboReminder.SelectedValue)) & "', " & _
                                   "   " & IIf(IsDate(mStartDate), "'" & Format(mStartDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                                   "   " & IIf(IsDate(mEndDate), "'" & Format(mEndDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                                    "   '" & CDbl(txtResolutionTime.Text) & "', " & _
                                   "   '" & EscapeSql(Trim(cboResolutionTime.SelectedValue)) & "', " & _
                                   "   '" & EscapeSql(Trim(txtDescription.Text)) & "', " & _
                                   "   '" & IIf(chkMonday.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkTuesday.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkWednesday.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkThursday.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkFriday.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkSaturday.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkSunday.Checked, "Y", "N") & "', " & _
                                   "   '" & Trim(Replace(txtMondayStart.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtMondayEnd.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtTuesdayStart.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtTuesdayEnd.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtWednesdayStart.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtWednesdayend.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtThursdayStart.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtThursdayEnd.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtFridayStart.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtFridayEnd.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtSaturdayStart.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtSaturdayEnd.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtSundayStart.Text, ":", "")) & "', " & _
                                   "   '" & Trim(Replace(txtSundayEnd.Text, ":", "")) & "', " & _
                                   "   '" & IIf(chkParts.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkLabor.Checked, "Y", "N") & "', " & _
                                   "   '" & IIf(chkTravel.Checked, "Y", "N") & "', " & _
                                    "   '" & EscapeSql(Trim(txtContractTemplateRemarks.Text)) & "', " & _
                                    "   '" & EscapeSql(Trim(txtRemarks.Text)) & "', " & _
                                    "   '" & IIf(chkRenewal.Checked, "Y", "N") & "', " & _
                                    "   '0', " & _
                                   "   '" & IIf(chkHoliday.Checked, "Y", "N") & "', " & _
                                    "   '" & EscapeSql(cboServiceType.SelectedValue) & "', " & _
                                   "   " & IIf(IsDate(mTermDate), "'" & Format(mTermDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                                   "   '" & CDbl(txtResponseTime.Text) & "', " & _
                                   "   '" & EscapeSql(cboResponseTime.SelectedValue) & "', " & _
                                   "   '1', " & _
                                    "   now(), " & _
                                   "   '" & EscapeSql(Session("usercd")) & "', " & _
                                   "   '" & EscapeSql(cboVisit.SelectedValue) & "', " & _
                                    "   '" & CDbl(txtVisit.Text) & "' " & _
                                   ")"

            Else
            ' The update rewrites the same editable columns but leaves RemindFlg, CTR1Count,
            ' isActive and the added date and user as the insert set them. It stamps the modified
            ' date and user instead.
            mSQL = "Update octr Set " & _
                                "   `CstmrCode` = '" & EscapeSql(Trim(txtBpCode.Text)) & "', " & _
                                   "   `CstmrName` = '" & EscapeSql(Trim(txtBPName.Text)) & "', " & _
                                   "   `CntctCode` = '" & EscapeSql(Trim(cboContactPerson.SelectedValue)) & "', " & _
                                   "   `Owner` = '" & EscapeSql(Trim(cboHandledBy.SelectedValue)) & "', " & _
                                   "   `Status` = '" & EscapeSql(Trim(cboStatus.SelectedValue)) & "', " & _
                                   "   `CntrcTmplt` = '" & EscapeSql(Trim(cboTemplate.SelectedValue)) & "', " & _
                                   "   `CntrcType` = '" & EscapeSql(Trim(cboContractType.SelectedValue)) & "', " & _
                                   "   `Renewal` = '" & IIf(chkRenewal.Checked, "Y", "N") & "', " & _
                                   "   `RemindVal` = '" & CDbl(txtReminder.Text) & "', " & _
                                   "   `RemindUnit` = '" & EscapeSql(Trim(cboReminder.SelectedValue)) & "', " & _
                                   "   `StartDate` = " & IIf(IsDate(mStartDate), "'" & Format(mStartDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                                   "   `EndDate` = " & IIf(IsDate(mEndDate), "'" & Format(mEndDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                                   "   `ResponsVal` = '" & CDbl(txtResolutionTime.Text) & "', " & _
                                   "   `ResponsUnt` = '" & EscapeSql(Trim(cboResolutionTime.SelectedValue)) & "', " & _
                                   "   `Descriptio` = '" & EscapeSql(Trim(txtDescription.Text)) & "', " & _
                                   "   `MonEnabled` = '" & IIf(chkMonday.Checked, "Y", "N") & "', " & _
                                   "   `TueEnabled` = '" & IIf(chkTuesday.Checked, "Y", "N") & "', " & _
                                   "   `WedEnabled` = '" & IIf(chkWednesday.Checked, "Y", "N") & "', " & _
                                   "   `ThuEnabled` = '" & IIf(chkThursday.Checked, "Y", "N") & "', " & _
                                   "   `FriEnabled` = '" & IIf(chkFriday.Checked, "Y", "N") & "', " & _
                                   "   `SatEnabled` = '" & IIf(chkSaturday.Checked, "Y", "N") & "', " & _
                                   "   `SunEnabled` = '" & IIf(chkSunday.Checked, "Y", "N") & "', " & _
                                   "   `MonStart` = '" & Trim(Replace(txtMondayStart.Text, ":", "")) & "', " & _
                                   "   `MonEnd` = '" & Trim(Replace(txtMondayEnd.Text, ":", "")) & "', " & _
                                   "   `TueStart` = '" & Trim(Replace(txtTuesdayStart.Text, ":", "")) & "', " & _
                                   "   `TueEnd` = '" & Trim(Replace(txtTuesdayEnd.Text, ":", "")) & "', " & _
                                   "   `WedStart` = '" & Trim(Replace(txtWednesdayStart.Text, ":", "")) & "', " & _
                                   "   `WedEnd` = '" & Trim(Replace(txtWednesdayend.Text, ":", "")) & "', " & _
                                   "   `ThuStart` = '" & Trim(Replace(txtThursdayStart.Text, ":", "")) & "', " & _
                                   "   `ThuEnd` = '" & Trim(Replace(txtThursdayEnd.Text, ":", "")) & "', " & _
                                   "   `FriStart` = '" & Trim(Replace(txtFridayStart.Text, ":", "")) & "', " & _
                                   "   `FriEnd` = '" & Trim(Replace(txtFridayEnd.Text, ":", "")) & "', " & _
                                   "   `SatStart` = '" & Trim(Replace(txtSaturdayStart.Text, ":", "")) & "', " & _
                                   "   `SatEnd` = '" & Trim(Replace(txtSaturdayEnd.Text, ":", "")) & "', " & _
                                   "   `SunStrart` = '" & Trim(Replace(txtSundayStart.Text, ":", "")) & "', " & _
                                   "   `SunEnd` = '" & Trim(Replace(txtSundayEnd.Text, ":", "")) & "', " & _
                                   "   `InclParts` = '" & IIf(chkParts.Checked, "Y", "N") & "', " & _
                                   "   `InclWork` = '" & IIf(chkLabor.Checked, "Y", "N") & "', " & _
                                   "   `InclTravel` = '" & IIf(chkTravel.Checked, "Y", "N") & "', " & _
                                    "   `Remarks1` = '" & EscapeSql(Trim(txtContractTemplateRemarks.Text)) & "', " & _
                                   "   `Remarks2` = '" & EscapeSql(Trim(txtRemarks.Text)) & "', " & _
                                   "   `InclHldays` = '" & IIf(chkHoliday.Checked, "Y", "N") & "', " & _
                                   "   `SrvcType` = '" & EscapeSql(cboServiceType.SelectedValue) & "', " & _
                                   "   `TermDate` = " & IIf(IsDate(mTermDate), "'" & Format(mTermDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                                   "   `ResponseV` = '" & CDbl(txtResponseTime.Text) & "', " & _
                                   "   `ResponseU` = '" & EscapeSql(cboResponseTime.SelectedValue) & "', " & _
                                   "   `dtlastmodified` = now(), " & _
                                   "   `lastmodifiedByUser` = '" & EscapeSql(Session("usercd")) & "', " & _
                                   "   `pmsVisit` = '" & EscapeSql(cboVisit.SelectedValue) & "', " & _
                                   "   `pmxNoofVisit` = '" & CDbl(txtVisit.Text) & "' " & _
                                   " Where ContractID ='" & EscapeSql(Session("ContractID")) & "'"

            End If
            ' The statement runs inside Try so that a database error reaches the catch below
            ' instead of the error page.
            Try

                oList.RunSQL(mSQL, Session("dbName"))


                ' This check still sees the empty ID, because the session is only set a few lines
                ' below, so it marks the insert path.
                If Session("ContractID") = "" Then
                    Dim oServiceCallTable As New DataTable

                    ' A new contract's ID is found by taking the row this user added last (the
                    ' highest ContractID; dtAdded ties within a second). Session("ContractID") must be set
                    ' here, because SaveItems, ViewData and the item insert all key on it.
                    mSQL = "Select ContractID from octr where addedbyUser='" & EscapeSql(Session("usercd")) & "' order by ContractID desc limit 1 "
                    ' The found ID is copied into the session. If the lookup returns no row, the
                    ' session stays empty and the next post inserts again.
                    oServiceCallTable = oList.GetSQLQuery(mSQL, Session("dbName"))

                    For Each mRow In oServiceCallTable.Rows
                        Session("ContractID") = CStr(mRow("ContractID"))
                    Next
                End If
                ' Item lines are saved after the header and after the new ID is known, because
                ' SaveItems keys its updates on Session("ContractID").
                SaveItems()

                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                EnableFields(False)
                ' ViewData refills txtContractNo from the saved row. The three grid loads below
                ' need that value, so ViewData must run before them.
                ViewData()

                btnAddItem.Visible = False

                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = False
                btnClose.Visible = False
                btnAddNew.Visible = True
                btnEdit.Visible = True
                lnkSearchCustomer.Style("display") = "none"
                PopulateItems()
                PopulateServiceCall()
                PopulatePMS()
                btnEdit.Enabled = True
                ' Rebinding recreated the item rows, so they are locked again for view mode.
                EnableDisableItemLines(False)

            Catch ex As Exception

                ' Single quotes are removed because ShowPopupMessage places the message inside a
                ' quoted JavaScript string.
                ShowPopupMessage("An issue occurred:" & Replace(ex.Message, "'", ""), "Not Saved! - Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks the form before a save and returns False at the first problem, after showing a popup
    ''' for it. The customer and the header start and end dates are required. Numeric and time boxes
    ''' are never rejected: any that is not numeric is reset in place to 0, so '08:30' passes as
    ''' 0830 while '8 am' becomes 0.
    ''' </summary>
    Function ValidateFields() As Boolean

        If Trim(txtBpCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")

            Return False
        End If
        If Trim(txtBPName.Text) = "" Then
            ShowPopupMessage("Please enter an customer name.", "No Customer Selected")

            Return False
        End If

        If Not (IsDate(txtStartDate.Text)) Then
            ShowPopupMessage("Please enter a valid start date.", "Invalid Entry")
            Return False
        End If
        If Not (IsDate(txtEndDate.Text)) Then
            ShowPopupMessage("Please enter a valid end date.", "Invalid Entry")
            Return False
        End If

        If Not IsNumeric(txtReminder.Text) Then
            txtReminder.Text = 0
        End If
        If Not IsNumeric(txtResolutionTime.Text) Then
            txtResolutionTime.Text = 0
        End If

        ' Colons are ignored for this test, in step with how btnPost_Click stores times without
        ' them.
        If Not IsNumeric(Replace(txtMondayStart.Text, ":", "")) Then
            txtMondayStart.Text = 0
        End If
        If Not IsNumeric(Replace(txtMondayEnd.Text, ":", "")) Then
            txtMondayEnd.Text = 0
        End If
        If Not IsNumeric(Replace(txtTuesdayStart.Text, ":", "")) Then
            txtTuesdayStart.Text = 0
        End If
        If Not IsNumeric(Replace(txtTuesdayEnd.Text, ":", "")) Then
            txtTuesdayEnd.Text = 0
        End If
        If Not IsNumeric(Replace(txtWednesdayStart.Text, ":", "")) Then
            txtWednesdayStart.Text = 0
        End If
        If Not IsNumeric(Replace(txtWednesdayend.Text, ":", "")) Then
            txtWednesdayend.Text = 0
        End If
        If Not IsNumeric(Replace(txtThursdayStart.Text, ":", "")) Then
            txtThursdayStart.Text = 0
        End If
        If Not IsNumeric(Replace(txtThursdayEnd.Text, ":", "")) Then
            txtThursdayEnd.Text = 0
        End If
        If Not IsNumeric(Replace(txtFridayStart.Text, ":", "")) Then
            txtFridayStart.Text = 0
        End If
        If Not IsNumeric(Replace(txtFridayEnd.Text, ":", "")) Then
            txtFridayEnd.Text = 0
        End If
        If Not IsNumeric(Replace(txtSaturdayStart.Text, ":", "")) Then
            txtSaturdayStart.Text = 0
        End If
        If Not IsNumeric(Replace(txtSaturdayEnd.Text, ":", "")) Then
            txtSaturdayEnd.Text = 0
        End If
        If Not IsNumeric(Replace(txtSundayStart.Text, ":", "")) Then
            txtSundayStart.Text = 0
        End If
        If Not IsNumeric(Replace(txtSundayEnd.Text, ":", "")) Then
            txtSundayEnd.Text = 0
        End If

        If Not IsNumeric(txtResponseTime.Text) Then
            txtResponseTime.Text = 0
        End If

        If Not IsNumeric(txtVisit.Text) Then
            txtVisit.Text = 0
        End If


        'validate lines 
        'just date validations please
        For Each row As GridViewRow In gridItem.Rows


            ' Every item row is checked, whether it is locked or not. The row label holds the
            ' stored zero-based line number.
            Dim txtRowStartDate As TextBox = DirectCast(row.FindControl("txtRowStartDate"), TextBox)
            Dim txtRowEndDate As TextBox = DirectCast(row.FindControl("txtRowEndDate"), TextBox)
            Dim txtRowTermDate As TextBox = DirectCast(row.FindControl("txtRowTermDate"), TextBox)
            Dim lblRowLine As Label = DirectCast(row.FindControl("lblRowLine"), Label)
            If Not (IsDate(txtRowStartDate.Text)) Then
                ShowPopupMessage("Items in row no " & CInt(lblRowLine.Text) + 1 & ":  Please enter a valid start date.", "Invalid Entry")
                Return False
            End If
            ' A row needs a start and an end date. The termination date only has to be a date when
            ' it is filled in, and it is not compared with the header range.
            Dim mRowStartDate As Date? = CDate(txtRowStartDate.Text)
            If Not (IsDate(txtRowEndDate.Text)) Then
                ShowPopupMessage("Items in row no " & CInt(lblRowLine.Text) + 1 & ":  Please enter a valid end date.", "Invalid Entry")
                Return False
            End If
            Dim mRowEndDate As Date? = CDate(txtRowEndDate.Text)


            If Trim(txtRowTermDate.Text) <> "" Then
                If Not (IsDate(txtRowTermDate.Text)) Then
                    ShowPopupMessage("Items in row no " & CInt(lblRowLine.Text) + 1 & ":  Please enter a valid termination date.", "Invalid Entry")
                    Return False
                End If
            End If
            ' Each line must fit inside the header period, starting on or after the header start
            ' and ending on or before the header end. A line that starts one day before the header
            ' start is rejected.
            If mRowStartDate < CDate(txtStartDate.Text) Then
                ShowPopupMessage("Items in row no " & CInt(lblRowLine.Text) + 1 & ":  The start date in the line must be within the range of the dates above.", "Invalid Entry")
                Return False

            End If
            If mRowEndDate > CDate(txtEndDate.Text) Then
                ShowPopupMessage("Items in row no " & CInt(lblRowLine.Text) + 1 & ":  The end date in the line must not be greater than the end date above.", "Invalid Entry")
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns to the contract list, the same target as Cancel.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("ServiceContractListForm.aspx")

    End Sub

    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub


    ''' <summary>
    ''' Shows a popup through the client function AlertMessage. Both texts are placed inside
    ''' single-quoted JavaScript strings as they are, so callers keep quotes out of them, and the
    ''' error path strips them. Registration uses the fixed key Alert, and ScriptManager keeps only
    ''' the first block for a given type and key, so one popup shows per request.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    ''' <summary>
    ''' Turns any value into text, with Nothing and DBNull becoming empty, and escapes it with
    ''' MySqlHelper.EscapeString. The result is only meaningful inside a single-quoted SQL literal,
    ''' which is how every caller in this class uses it.
    ''' </summary>
    Private Function EscapeSql(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Switches to a blank new contract without leaving the page. Clearing the session ID makes the
    ''' next post insert rather than update. Because ClearFields empties txtContractNo first, the
    ''' three grids rebind for contract ''.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddNew.Click

        Session("contractID") = ""
        InitializeSession()
        ClearFields()
        EnableFields(True)
        btnAddItem.Visible = False

        btnPost.Visible = True
        btnCancel.Visible = True

        btnPrint.Visible = False
        btnClose.Visible = False

        btnEdit.Visible = False
        btnAddNew.Visible = False
        lnkSearchCustomer.Style("display") = "inline"
        PopulateItems()
        PopulateServiceCall()
        PopulatePMS()
        EnableDisableItemLines(False)

    End Sub

    ''' <summary>
    ''' Puts the loaded contract into edit mode. The session ID is kept, so posting updates it, and
    ''' the customer search link stays hidden, so the customer cannot change. Add Item shows only
    ''' here. Item lines without a termination date become editable, and only those are written by
    ''' SaveItems.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click

        EnableFields(True)
        btnAddItem.Visible = True
        EnableDisableItemLines(True)
        btnPost.Visible = True
        btnCancel.Visible = True

        btnPrint.Visible = False
        btnClose.Visible = False

        btnEdit.Visible = False
        btnAddNew.Visible = False
    End Sub

#End Region

#Region "Free Code"
    Sub InitializeSession()

    End Sub
    Sub GetSession()

    End Sub
    Sub SaveSession()


    End Sub

    ''' <summary>
    ''' Lists customers whose name contains the search text and opens the customer popup. Each
    ''' backslash becomes four, so the MySQL literal yields two and LIKE reads one literal
    ''' backslash; single quotes are doubled. % and _ in the text still act as wildcards, and empty
    ''' text lists every customer.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchCustomer.Click
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        mSQL = "select customerName as customerName, " & _
               "       code From customer " & _
               " where customerName like '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' " & _
               "Order by customerName "

        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))
        gvCustomerList.DataSource = oTable
        gvCustomerList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)

    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged

        ' Grid cells hold HTML-encoded text, so values such as "&amp;" are decoded before use.
        ' Code is read from cell 0 and name from cell 1.
        Dim mCustomerCode As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim mCustomerName As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)

        txtBpCode.Text = mCustomerCode
        txtBPName.Text = mCustomerName
        ' Picking a customer replaces the code and name and reloads the contacts, which drops any
        ' contact chosen for the previous customer.
        PopulateBPContact(mCustomerCode)


        ' Closes the customer popup on the client once the postback returns.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)

    End Sub

    ''' <summary>
    ''' Binds the item grid with this contract's CTR1 lines in line order. Dates come back as
    ''' MM/dd/yyyy text, which IsDate and CDate read in ValidateFields and SaveItems. The contract
    ''' is taken from txtContractNo rather than the session, so that box must be filled first.
    ''' </summary>
    Sub PopulateItems()
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        mSQL = "select line, " & _
               "       insID, " & _
               "       manufSN, " & _
               "       internalSN, " & _
               "       itemCode, " & _
               "       itemName, " & _
               "       date_format(StartDate,'%m/%d/%Y') as StartDate, " & _
               "       date_format(EndDate,'%m/%d/%Y') as EndDate, " & _
               "       date_format(TermDate,'%m/%d/%Y') as TermDate " & _
               "From CTR1 Where ContractID = '" & EscapeSql(txtContractNo.Text) & "' " & _
               "Order by Line "
        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))
        gridItem.DataSource = oTable
        gridItem.DataBind()


    End Sub
    ''' <summary>
    ''' Lists every service call whose contractID matches the contract number into gvList.
    ''' </summary>
    Sub PopulateServiceCall()
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        mSQL = "select " & _
"p.callID, " & _
"   p.dtAdded, " & _
"   p.`subject`, " & _
"   p.customerCode, " & _
"   p.customerName, " & _
"   p.contactCode, " & _
"   p.manufSN, " & _
"   p.internalSN, " & _
"   p.contractID, " & _
"   p.cntrctDate, " & _
"   p.resolDate, " & _
"   p.resolTime, " & _
"   p.free_1, " & _
"   p.free_2, " & _
"   p.origin, " & _
"   p.itemCode, " & _
"   p.itemName, " & _
"   p.itemGroup, " & _
"   p.`status`, " & _
"   p.priority, " & _
"   p.callType, " & _
"   p.problemTyp, " & _
"   p.assignee, " & _
"   p.descrption, " & _
"   p.technician, " & _
"   p.resolution, " & _
"   p.isQueue, " & _
"   p.Queue, " & _
"   p.resolOnDate, " & _
"   p.resolOnTime, " & _
"   p.respByDate, " & _
"   p.respByTime, " & _
"   p.respOnDate, " & _
"   p.respOnTime, " & _
"   p.respAssign, " & _
"   p.AssignDate, " & _
"   p.AssignTime, " & _
"   p.dtClosed, " & _
"   p.closedByUser From servicecall p " & _
"Left Join customer C on p.customerCode = C.code " & _
"Where p.contractID='" & EscapeSql(Trim(txtContractNo.Text)) & "' "

        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))
        gvList.DataSource = oTable
        gvList.DataBind()

    End Sub
    ''' <summary>
    ''' Runs the same query as PopulateServiceCall with an extra isPMS = 1 filter, so a PMS call
    ''' appears in both grids.
    ''' </summary>
    Sub PopulatePMS()
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        mSQL = "select " & _
"p.callID, " & _
"   p.dtAdded, " & _
"   p.`subject`, " & _
"   p.customerCode, " & _
"   p.customerName, " & _
"   p.contactCode, " & _
"   p.manufSN, " & _
"   p.internalSN, " & _
"   p.contractID, " & _
"   p.cntrctDate, " & _
"   p.resolDate, " & _
"   p.resolTime, " & _
"   p.free_1, " & _
"   p.free_2, " & _
"   p.origin, " & _
"   p.itemCode, " & _
"   p.itemName, " & _
"   p.itemGroup, " & _
"   p.`status`, " & _
"   p.priority, " & _
"   p.callType, " & _
"   p.problemTyp, " & _
"   p.assignee, " & _
"   p.descrption, " & _
"   p.technician, " & _
"   p.resolution, " & _
"   p.isQueue, " & _
"   p.Queue, " & _
"   p.resolOnDate, " & _
"   p.resolOnTime, " & _
"   p.respByDate, " & _
"   p.respByTime, " & _
"   p.respOnDate, " & _
"   p.respOnTime, " & _
"   p.respAssign, " & _
"   p.AssignDate, " & _
"   p.AssignTime, " & _
"   p.dtClosed, " & _
"   p.closedByUser From servicecall p " & _
"Left Join customer C on p.customerCode = C.code " & _
"Where p.contractID='" & EscapeSql(Trim(txtContractNo.Text)) & "' " & _
"   and p.isPMS = 1 "
        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))
        gridPMS.DataSource = oTable
        gridPMS.DataBind()


    End Sub
    ''' <summary>
    ''' Searches the current customer's equipment cards for items that can go on a line and opens
    ''' the item popup. With no customer chosen, the filter matches cards with an empty customer
    ''' code.
    ''' </summary>
    Protected Sub btnSearchItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchItem.Click
        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""
        ' Backslashes are escaped for the SQL string and again for LIKE before quotes are doubled,
        ' so the added escapes are not escaped again. % and _ are left as they are and act as LIKE wildcards.
        Dim mSearch As String = Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''")

        ' Items already on a CTR1 line are listed only if a specific CTR1 row has a termination
        ' date other than 1900-01-01. That row is the one with the largest contractID, and within
        ' that contract the highest line. A NULL termination date maps to 1900-01-01 and so
        ' excludes the item. Item name matches anywhere, but code and internal SN match only as a
        ' prefix.
        mSQL = "select distinct i.itemcode, " & _
               "       i.itemname, " & _
               "       i.internalSN " & _
               "From equipmentcard i " & _
               "Left Join ctr1 c on i.itemcode=c.itemcode " & _
               "and i.internalSN=c.internalSN " & _
               " where i.customerCode = '" & EscapeSql(Trim(txtBpCode.Text)) & "' " & _
               "   and (i.itemname like '%" & mSearch & "%' " & _
               "        or i.itemcode like '" & mSearch & "%' " & _
               "        or i.internalSN like '" & mSearch & "%') " & _
               "   and (c.contractID is null or ifnull((select termDate " & _
               "                                           from ctr1 " & _
               "                                           Where itemcode=i.itemcode " & _
               "                                                  and internalSN=i.internalSN " & _
               "                                          Order by cast(contractID as unsigned) desc, line desc " & _
               "                                           Limit 1) " & _
               "                                        ,'1900-01-01') <> '1900-01-01' )" & _
               "Order by i.itemname "


        ' DISTINCT collapses the repeated rows the join yields when an item appears on several
        ' CTR1 lines.
        oTable = oList.GetSQLQuery(mSQL, Session("dbName"))
        gvItemList.DataSource = oTable
        gvItemList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)

    End Sub

    ''' <summary>
    ''' Adds the picked equipment item to the current contract as a new CTR1 line. It writes
    ''' straight to the database without waiting for Post, and the line takes the header start and
    ''' end dates as they stand in the form.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged

        ' Cells 0 to 2 hold the code, name and internal SN. They are HTML-decoded, as in the
        ' customer picker.
        Dim mItemCode As String = System.Web.HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(0).Text)
        Dim mItemName As String = System.Web.HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(1).Text)
        Dim mInternalSN As String = System.Web.HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(2).Text)

        Dim oTable As New DataTable
        Dim oList As New BasePage
        Dim mSQL As String = ""

        ' Header dates are parsed the same way as in btnPost_Click. A blank or invalid start or
        ' end date gives a null line date.
        Dim mStartDate As Date?
        If IsDate(txtStartDate.Text) Then
            mStartDate = CDate(txtStartDate.Text)
        Else
            mStartDate = Nothing
        End If
        Dim mEndDate As Date?
        If IsDate(txtEndDate.Text) Then
            mEndDate = CDate(txtEndDate.Text)
        Else
            mEndDate = Nothing
        End If
        Dim mTermDate As Date?
        If IsDate(txtTerminationDate.Text) Then
            mTermDate = CDate(txtTerminationDate.Text)
        Else
            mTermDate = Nothing
        End If
        mSQL = "Insert Into CTR1 ( " & _
               "  ContractID, " & _
               "  Line, " & _
               "  InternalSN, " & _
               "  ItemCode, " & _
               "  ItemName, " & _
               "  ItemGroup, " & _
               "  StartDate, " & _
               "  EndDate, " & _
               "  ItmGrpName " & _
               ") Select  " & _
               "  '" & EscapeSql(Session("contractID")) & "', " & _
               " ifnull((select max(line) from CTR1 where ContractID='" & EscapeSql(Session("contractID")) & "') + 1,0), " & _
               " '" & EscapeSql(Trim(mInternalSN)) & "', " & _
               " '" & EscapeSql(Trim(mItemCode)) & "', " & _
               " '" & EscapeSql(Trim(mItemName)) & "', " & _
               " i.itmsgrpcod, " & _
               "  " & IIf(IsDate(mStartDate), "'" & Format(mStartDate, "yyyy-MM-dd") & "'", "null") & ", " & _
               "  " & IIf(IsDate(mEndDate), "'" & Format(mEndDate, "yyyy-MM-dd") & "'", "null") & ", " & _
               " ig.description " & _
               "From Item i " & _
               "Left Join Itemgroup ig on i.itmsgrpcod=ig.code " & _
               "Where i.itmcode = '" & EscapeSql(Trim(mItemCode)) & "'"

        ' After the insert the item grid is rebound, the search result grid is emptied, and the
        ' item popup is hidden on the client.
        oList.RunSQL(mSQL, Session("dbName"))
        PopulateItems()
        gvItemList.DataSource = Nothing
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem();", True)

    End Sub


    ''' <summary>
    ''' Looks up the three date boxes in each bound data row. Header and footer rows are skipped by
    ''' the row-type test.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs)

        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim txtRowStartDate As TextBox = DirectCast(e.Row.FindControl("txtRowStartDate"), TextBox)
            Dim txtRowEndDate As TextBox = DirectCast(e.Row.FindControl("txtRowEndDate"), TextBox)
            Dim txtRowTermDate As TextBox = DirectCast(e.Row.FindControl("txtRowTermDate"), TextBox)

        End If

    End Sub

    ''' <summary>
    ''' Sets whether each item row's date boxes can be edited. False locks every row. True unlocks a
    ''' row only when its termination box does not hold a valid date, so a row with an empty
    ''' termination date opens and one with a date stays locked. It acts on the grid's current rows,
    ''' so it must run after each bind.
    ''' </summary>
    Sub EnableDisableItemLines(ByVal mEnable As Boolean)
        'Loop through grid and make read only fields
        For Each row As GridViewRow In gridItem.Rows


            Dim txtRowStartDate As TextBox = DirectCast(row.FindControl("txtRowStartDate"), TextBox)
            Dim txtRowEndDate As TextBox = DirectCast(row.FindControl("txtRowEndDate"), TextBox)
            Dim txtRowTermDate As TextBox = DirectCast(row.FindControl("txtRowTermDate"), TextBox)
            If mEnable = False Then
                txtRowStartDate.Enabled = False
                txtRowEndDate.Enabled = False
                txtRowTermDate.Enabled = False
            Else
                If IsDate(txtRowTermDate.Text) Then
                    txtRowStartDate.Enabled = False
                    txtRowEndDate.Enabled = False
                    txtRowTermDate.Enabled = False

                Else

                    txtRowStartDate.Enabled = True
                    txtRowEndDate.Enabled = True
                    txtRowTermDate.Enabled = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the dates of editable item rows back to CTR1, one update per row. A row counts as
    ''' editable when its start box is enabled. That state is set in btnEdit_Click and reaches the
    ''' post through view state, so locked rows and all rows in view mode are skipped. Start and end
    ''' already passed ValidateFields, so only a blank termination date is stored as null.
    ''' </summary>
    Sub SaveItems()

        Dim oList As New BasePage
        Dim mSQL As String = ""
        For Each row As GridViewRow In gridItem.Rows


            Dim txtRowStartDate As TextBox = DirectCast(row.FindControl("txtRowStartDate"), TextBox)
            Dim txtRowEndDate As TextBox = DirectCast(row.FindControl("txtRowEndDate"), TextBox)
            Dim txtRowTermDate As TextBox = DirectCast(row.FindControl("txtRowTermDate"), TextBox)
            Dim lblRowLine As Label = DirectCast(row.FindControl("lblRowLine"), Label)

            Dim mRowStartDate As Date?
            If IsDate(txtRowStartDate.Text) Then
                mRowStartDate = CDate(txtRowStartDate.Text)
            Else
                mRowStartDate = Nothing
            End If
            Dim mRowEndDate As Date?
            If IsDate(txtRowEndDate.Text) Then
                mRowEndDate = CDate(txtRowEndDate.Text)
            Else
                mRowEndDate = Nothing
            End If
            Dim mRowTermDate As Date?
            If IsDate(txtRowTermDate.Text) Then
                mRowTermDate = CDate(txtRowTermDate.Text)
            Else
                mRowTermDate = Nothing
            End If
            If txtRowStartDate.Enabled = True Then
                mSQL = "Update ctr1 SET " & _
                       "   startDate = " & IIf(IsDate(mRowStartDate), "'" & Format(mRowStartDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                       "   endDate = " & IIf(IsDate(mRowEndDate), "'" & Format(mRowEndDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                       "   TermDate = " & IIf(IsDate(mRowTermDate), "'" & Format(mRowTermDate, "yyyy-MM-dd") & "'", "null") & " " & _
                       "Where contractID = '" & EscapeSql(Session("contractID")) & "' " & _
                       "   and line = '" & EscapeSql(lblRowLine.Text) & "' "
                ' The row is matched by contract and by the line number shown in its label. A line
                ' that matches nothing changes no rows.
                oList.RunSQL(mSQL, Session("dbName"))
            End If

        Next
    End Sub
#End Region

End Class
