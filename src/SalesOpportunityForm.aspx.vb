Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SalesOpportunityForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string when the text is not numeric. Otherwise it formats the value with
    ''' the composite pattern held in Session("Q_FormatQty"), so the output depends on how that
    ''' session value was set up. For example, a pattern of "{0:N2}" would turn "1234.5" into
    ''' "1,234.50".
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim dispValue As String = ""

        If IsNumeric(iValue) Then
            dispValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return dispValue
    End Function

    ''' <summary>
    ''' Formats with the pattern in Session("Q_FormatPrice"). ViewData sends every numeric header
    ''' value through this function, including the predicted-closing count, so all of them share the
    ''' price pattern.
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim dispValue As String = ""

        If IsNumeric(iValue) Then
            dispValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If

        Return dispValue
    End Function

    ''' <summary>
    ''' Works like DisplayPrice but takes its pattern from Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim dispValue As String = ""

        If IsNumeric(iValue) Then
            dispValue = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If

        Return dispValue
    End Function

    ''' <summary>
    ''' Init fires before Load, so the login check and the master-page labels are dealt with before
    ''' Page_Load touches any data.
    ''' </summary>
    Private Sub SalesOpportunityForm_Init(sender As Object, e As EventArgs) Handles Me.Init

        InitiatePageDisplay("Sales Opportunity")
    End Sub
    ''' <summary>
    ''' Only the first GET fills the drop-downs and loads the record; postbacks rely on view state
    ''' to keep list items and field values. The lists must be filled before LoadData, because
    ''' ViewData sets SelectedValue on the employee and owner lists and ClearFields selects index 0.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Session("transType") = ""
            PopulateUsers()
            PopulateSalesEmployee()
            PopulateStage()
            LoadData()
        End If

    End Sub
    ''' <summary>
    ''' Leaves without saving anything and goes back to the list page.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Response.Redirect("SalesOpportunityListForm.aspx")
    End Sub
    ''' <summary>
    ''' Fills the master page's header labels from session values. FindControl returns Nothing when
    ''' the master has no control with that ID, and setting Text would then raise a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        ' Using "=" rather than "Is" makes this a late-bound comparison, which treats an empty
        ' user code the same as a missing one. Response.Redirect with a single argument ends the
        ' response, so the label code below does not run for a visitor who is not logged in.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' Each lookup reuses the same variable; only the label found last is held afterwards.
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

    End Sub
    ''' <summary>
    ''' An empty Session("OpprId") puts the form in new-record mode: fields editable, Post and
    ''' Cancel shown. A missing session key also compares equal to "" here. Otherwise the record is
    ''' loaded read-only. An Open record can then be edited or given stages, while a Won or Lost one
    ''' only offers Add New.
    ''' </summary>
    Public Sub LoadData()
        If Session("OpprId") = "" Then
            ClearFields()
            EnableFields(True)
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = False
            btnEdit.Visible = False
            btnAddStage.Visible = False
            ' The customer-search link is shown or hidden through CSS display instead of Visible,
            ' so it is always rendered and client script can still reach it.
            lnkSearchCustomer.Style("display") = "inline"
        Else
            EnableFields(False)
            InitializeSession()
            ViewData()
            ' txtStatus holds the word that ViewData maps from the status code, so this test
            ' depends on ViewData having run just before.
            If txtStatus.Text <> "Open" Then
                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = False
                btnClose.Visible = False
                btnAddNew.Visible = True
                btnEdit.Visible = False
                btnAddStage.Visible = False
                lnkSearchCustomer.Style("display") = "none"
            Else


                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = False
                btnClose.Visible = False
                btnAddNew.Visible = True
                btnEdit.Visible = True
                btnAddStage.Visible = True
                lnkSearchCustomer.Style("display") = "none"
            End If
        End If
        ' The stage grid filters on txtOpportunityNo.Text, which ClearFields blanks in new-record
        ' mode, so the grid is then bound to stages with an empty opportunity ID.
        PopulateItems()
    End Sub


    ''' <summary>
    ''' Lists active users by name. A leading blank item with value "0" lets ClearFields's
    ''' SelectedIndex = 0 mean that no owner is chosen.
    ''' </summary>
    Public Sub PopulateUsers()
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""


        sql = "select userid,  usernm from users where inactive=0 Order by usernm "

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))

        cboOwner.Items.Clear()
        cboOwner.Items.Add(New ListItem("", CType(0, String)))
        For Each row1 In dt.Rows
            cboOwner.Items.Add(New ListItem(row1("usernm"), CType(row1("userid"), String)))
        Next

    End Sub
    ''' <summary>
    ''' There is no blank entry, so index 0 (the one ClearFields and btnSaveEdit_Click reset to) is
    ''' the stage with the lowest StepId. The item value is Num, not StepId.
    ''' </summary>
    Public Sub PopulateStage()
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""


        sql = "select Num,Descript from opportunityStage Order by StepId "

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))

        cboStageStage.Items.Clear()
        For Each row1 In dt.Rows
            cboStageStage.Items.Add(New ListItem(row1("Descript"), CType(row1("Num"), String)))
        Next

    End Sub
    ''' <summary>
    ''' One query fills both the header list and the stage-dialog list, so they offer the same
    ''' active employees. Each starts with a blank "0" item, which btnSaveEdit_Click rejects as "no
    ''' employee selected".
    ''' </summary>
    Public Sub PopulateSalesEmployee()
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""


        sql = "SELECT sempcd,sempnm FROM salesemp where inactive=0 order by sempnm "
        dt = clsBase.GetSQLQuery(sql, Session("dbName"))

        cboSalesEmployee.Items.Clear()
        cboSalesEmployee.Items.Add(New ListItem("", CType(0, String)))
        cboStageSalesEmployee.Items.Clear()
        cboStageSalesEmployee.Items.Add(New ListItem("", CType(0, String)))
        For Each row1 In dt.Rows
            cboSalesEmployee.Items.Add(New ListItem(row1("sempnm"), CType(row1("sempcd"), String)))
            cboStageSalesEmployee.Items.Add(New ListItem(row1("sempnm"), CType(row1("sempcd"), String)))
        Next

    End Sub

    ''' <summary>
    ''' Loads the opportunity whose OpprId is in the session. The left join leaves the customer name
    ''' blank when the code has no customer row. The CASE turns the codes O, W and L into Open, Won
    ''' and Lost. Only the first row is used, and when there is no row the fields keep their current
    ''' values.
    ''' </summary>
    Public Sub ViewData()
        Dim clsBase As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""

        sql = "select " &
                "   o.OpprId, " &
                "   o.bpCode, " &
                "   ifnull(c.customername,'') as custmrName, " &
                "   o.name, " &
                "   o.bpContactCode, " &
                "   (Case o.`status` when 'O' then 'Open' when 'W' then 'Won' when 'L' then 'Lost' end) as `status`, " &
                "   o.OpenDate, " &
                "   ifnull(o.TerritoryID,0) as TerritoryID, " &
                "   ifnull(o.TerritoryName,'') as TerritoryName, " &
                "   o.CloseDate, " &
                "   o.SlpCode, " &
                "   o.owner, " &
                "   ifnull(o.CloPrcnt,0) as CloPrcnt, " &
                "   ifnull(o.remarks,'') as remarks, " &
                "   ifnull(o.predictedClosing,0) as predictedClosing, " &
                "   ifnull(o.predictedClosingUOM,'Months') as predictedClosingUOM, " &
                "   ifnull(o.predictedClosingDate,'') as predictedClosingDate, " &
                "   ifnull(o.potentialAmount,0) as potentialAmount, " &
                "   ifnull(o.weightedAmount,0) as weightedAmount, " &
                "   ifnull(o.grossProfit,0) as grossProfit, " &
                "   ifnull(o.grossProfitTotal,0) as grossProfitTotal " &
                "From SalesOpprtunity o " &
                "Left Join Customer c on o.bpCode=c.code " &
                "Where o.OpprId='" & Trim(Session("OpprId")) & "'"

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))

        For Each row1 In dt.Rows
            txtOpportunityNo.Text = row1("OpprId")
            txtBpCode.Text = row1("bpCode")
            txtBPName.Text = row1("custmrName")
            txtOppotunityName.Text = row1("name")
            txtStatus.Text = row1("status")
            txtTotalAmountInvoiced.Text = ""
            ' Dates are shown as MM/dd/yyyy. CDate later parses these boxes back using the current
            ' culture, in ValidateFields and btnPost_Click.
            txtStartDate.Text = Format(CDate(row1("OpenDate")), "MM/dd/yyyy")
            ' btnPost_Click stores a NULL CloseDate for Open records, so the box is only filled
            ' when a date exists. Otherwise it keeps whatever text it already had.
            If Not IsDBNull(row1("closeDate")) Then
                txtClosingDate.Text = Format(CDate(row1("CloseDate")), "MM/dd/yyyy")
            End If

            ' A stored employee code can be missing from the list, for example when
            ' PopulateSalesEmployee filtered that employee out as inactive. Setting SelectedValue
            ' to a missing value throws, so the code is first added as its own text and value.
            If cboSalesEmployee.Items.FindByValue(CStr(row1("SlpCode"))) Is Nothing Then
                cboSalesEmployee.Items.Add(New ListItem(CStr(row1("SlpCode")), CStr(row1("SlpCode"))))
            End If
            cboSalesEmployee.SelectedValue = row1("SlpCode")
            ' Does the same for an owner who is no longer an active user.
            If cboOwner.Items.FindByValue(CStr(row1("owner"))) Is Nothing Then
                cboOwner.Items.Add(New ListItem(CStr(row1("owner")), CStr(row1("owner"))))
            End If
            cboOwner.SelectedValue = row1("owner")
            txtTerritory.Text = row1("TerritoryName")
            txtOpenActivities.Text = ""
            txtClosing.Text = row1("CloPrcnt")

            ' Any status word other than Won or Lost selects the Open radio button.
            Select Case row1("status")
                Case "Won"
                    RadioWon.Checked = True
                    RadioOpen.Checked = False
                    RadioLost.Checked = False
                Case "Lost"
                    RadioWon.Checked = False
                    RadioOpen.Checked = False
                    RadioLost.Checked = True
                Case Else
                    RadioWon.Checked = False
                    RadioOpen.Checked = True
                    RadioLost.Checked = False
            End Select

            ' The ifnull defaults in the query (0, and 'Months' for the unit) keep these
            ' assignments from receiving DBNull.
            txtProdictedClosing.Text = DisplayPrice(row1("predictedClosing"))
            cboProdictedClosing.SelectedValue = row1("predictedClosingUOM")
            ' An empty predictedClosingDate fails IsDate and shows as a blank box.
            txtPredictedClosingDate.Text = If(IsDate(row1("predictedClosingDate")), Format(CDate(row1("predictedClosingDate")), "MM/dd/yyyy"), "")
            txtPotentialAmount.Text = DisplayPrice(row1("potentialAmount"))
            txtWeightedAmount.Text = DisplayPrice(row1("weightedAmount"))
            txtGrossProfit.Text = DisplayPrice(row1("grossProfit"))
            txtGrossProfitTotal.Text = DisplayPrice(row1("grossProfitTotal"))
            Exit For
        Next

    End Sub
    ''' <summary>
    ''' Resets the form to the defaults for a new record. Status becomes Open. The numeric boxes
    ''' become "0" so that the later CDbl calls accept them. The lists go to their first item, which
    ''' for employee and owner is the blank "0" entry.
    ''' </summary>
    Public Sub ClearFields()
        txtOpportunityNo.Text = ""
        txtBpCode.Text = ""
        txtBPName.Text = ""
        txtOppotunityName.Text = ""
        txtStatus.Text = ""
        txtTotalAmountInvoiced.Text = ""
        txtStartDate.Text = ""
        txtClosingDate.Text = ""

        cboSalesEmployee.SelectedIndex = 0
        cboOwner.SelectedIndex = 0
        txtTerritory.Text = ""

        txtOpenActivities.Text = ""

        RadioWon.Checked = False
        RadioOpen.Checked = True
        RadioLost.Checked = False

        txtProdictedClosing.Text = "0"
        cboProdictedClosing.SelectedIndex = 0
        txtPredictedClosingDate.Text = ""
        txtPotentialAmount.Text = "0"
        txtWeightedAmount.Text = "0"
        txtGrossProfit.Text = "0"
        txtGrossProfitTotal.Text = "0"

    End Sub
    ''' <summary>
    ''' Some boxes stay disabled whatever mEnable says: the opportunity number, the customer name
    ''' (filled by the customer search), the status, the closing date and the predicted closing date
    ''' (computed by ValidateFields).
    ''' </summary>
    Public Sub EnableFields(mEnable As Boolean)
        txtOpportunityNo.Enabled = False
        txtBpCode.Enabled = mEnable
        txtBPName.Enabled = False
        txtOppotunityName.Enabled = mEnable
        txtStatus.Enabled = False
        txtTotalAmountInvoiced.Enabled = False
        txtStartDate.Enabled = mEnable
        txtClosingDate.Enabled = False

        cboSalesEmployee.Enabled = mEnable
        cboOwner.Enabled = mEnable
        txtTerritory.Enabled = mEnable

        txtOpenActivities.Enabled = False

        RadioWon.Enabled = mEnable
        RadioOpen.Enabled = mEnable
        RadioLost.Enabled = mEnable

        txtProdictedClosing.Enabled = mEnable
        cboProdictedClosing.Enabled = mEnable
        txtPredictedClosingDate.Enabled = False
        txtPotentialAmount.Enabled = mEnable
        txtWeightedAmount.Enabled = mEnable
        txtGrossProfit.Enabled = mEnable
        txtGrossProfitTotal.Enabled = mEnable

    End Sub
    ''' <summary>
    ''' Saves the header. After validation the radio choice becomes O, W or L. The code then inserts
    ''' when Session("OpprId") is empty and updates otherwise. CloseDate is NULL for Open and now()
    ''' for Won or Lost, so every save of a closed record stamps the close date again with the
    ''' current time.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim clsBase As New BasePage
        Dim sql As String
        Dim status As String
        Dim dt As DataTable
        If ValidateFields() = True Then
            sql = ""
            status = ""
            If RadioOpen.Checked = True Then
                status = "O"
            ElseIf RadioWon.Checked = True Then
                status = "W"
            ElseIf RadioLost.Checked = True Then
                status = "L"
            End If


            ' On insert, bpContactCode, TerritoryID and CloPrcnt are fixed at '0' and remarks is
            ' written empty. From then on, CloPrcnt is only changed by btnSaveEdit_Click, which
            ' derives it from the stages.
            If Session("OpprId") = "" Then
                sql = "Insert Into SalesOpprtunity (" &
                        "   bpCode, " &
                        "   name, " &
                        "   bpContactCode, " &
                        "   `status`, " &
                        "   OpenDate, " &
                        "   TerritoryID, " &
                        "   TerritoryName, " &
                        "   CloseDate, " &
                        "   SlpCode, " &
                        "   owner, " &
                        "   CloPrcnt, " &
                        "   remarks, " &
                        "   predictedClosing, " &
                        "   predictedClosingUOM, " &
                        "   predictedClosingDate, " &
                        "   potentialAmount, " &
                        "   weightedAmount, " &
                        "   grossProfit, " &
                        "   grossProfitTotal, " &
                        "   isActive, " &
                        "   dtAdded, " &
                        "   addedByUser " &
                        ") Values (" &
                        "   '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtBpCode.Text) & "', " &
                        "   '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtOppotunityName.Text) & "', " &
                        "   '0', " &
                        "   '" & status & "', " &
                        "   '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "', " &
                        "   '0', " &
                        "   '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtTerritory.Text) & "', " &
                        "   " & IIf(status = "O", "null", "now()") & ", " &
                        "   '" & cboSalesEmployee.SelectedValue & "', " &
                        "   '" & cboOwner.SelectedValue & "', " &
                        "   '0', " &
                        "   '" & Replace("", "'", "''") & "', " &
                        "   '" & CDbl(txtProdictedClosing.Text) & "', " &
                        "   '" & cboProdictedClosing.SelectedValue & "', " &
                        "   " & If(txtPredictedClosingDate.Text = "", "null", "'" & Format(CDate(txtPredictedClosingDate.Text), "yyyy-MM-dd") & "'") & ", " &
                        "   '" & CDbl(txtPotentialAmount.Text) & "', " &
                        "   '" & CDbl(txtWeightedAmount.Text) & "', " &
                        "   '" & CDbl(txtGrossProfit.Text) & "', " &
                        "   '" & CDbl(txtGrossProfitTotal.Text) & "', " &
                        "   1, " &
                        "   now(), " &
                        "   '" & Session("usercd") & "' " &
                        ")"

            Else


                ' The update leaves CloPrcnt, isActive, dtAdded and addedByUser alone, so the
                ' closing percentage derived from the stages survives an edit of the header.
                sql = "Update SalesOpprtunity Set" &
                        "   bpCode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtBpCode.Text) & "', " &
                        "   name = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtOppotunityName.Text) & "', " &
                        "   bpContactCode = '0', " &
                        "   `status` = '" & status & "', " &
                        "   OpenDate = '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "', " &
                        "   TerritoryID = '0', " &
                        "   TerritoryName = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtTerritory.Text) & "', " &
                        "   CloseDate =  " & IIf(status = "O", "null", "now()") & ", " &
                        "   SlpCode = '" & cboSalesEmployee.SelectedValue & "', " &
                        "   owner = '" & cboOwner.SelectedValue & "', " &
                        "   remarks = '', " &
                        "   predictedClosing = '" & CDbl(txtProdictedClosing.Text) & "', " &
                        "   predictedClosingUOM = '" & cboProdictedClosing.SelectedValue & "', " &
                        "   predictedClosingDate = " & If(txtPredictedClosingDate.Text = "", "null", "'" & Format(CDate(txtPredictedClosingDate.Text), "yyyy-MM-dd") & "'") & ", " &
                        "   potentialAmount = '" & CDbl(txtPotentialAmount.Text) & "', " &
                        "   weightedAmount = '" & CDbl(txtWeightedAmount.Text) & "', " &
                        "   grossProfit = '" & CDbl(txtGrossProfit.Text) & "', " &
                        "   grossProfitTotal = '" & CDbl(txtGrossProfitTotal.Text) & "', " &
                        "   dtlastModified = now(), " &
                        "   lastModifiedByUser = '" & Session("usercd") & "' " &
                        " Where OpprId='" & Session("OpprId") & "'"


            End If

            Try
                clsBase.RunSQL(sql, Session("dbName"))
                ' The insert does not return the new key, so the code reads back the highest
                ' OpprId added by this user and stores it in the session. ViewData then loads that
                ' row, and later saves take the update path.
                If Session("OpprId") = "" Then 'get OpprId
                    dt = New DataTable
                    sql = "SElect OpprId from SalesOpprtunity where addedbyUser='" & Session("usercd") & "' order by OpprId desc limit 1 "
                    dt = clsBase.GetSQLQuery(sql, Session("dbName"))
                    For Each row1 In dt.Rows
                        Session("OpprId") = CStr(row1("OpprId"))
                    Next

                End If
                ' After a save the form drops back to read-only view and reloads the row from the
                ' database, so the shown values are exactly what was stored.
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                EnableFields(False)
                ViewData()
                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = False
                btnClose.Visible = False
                btnAddNew.Visible = True
                btnAddStage.Visible = True
                lnkSearchCustomer.Style("display") = "none"

                PopulateItems()
                ' This must come after ViewData, which sets txtStatus; only Open records can be
                ' edited.
                btnEdit.Visible = (txtStatus.Text = "Open")
            Catch ex As Exception
                ' Apostrophes are removed from the error text because ShowPopupMessage places it
                ' inside a single-quoted JavaScript string.
                ShowPopupMessage("An issue occurred:" & Replace(ex.Message, "'", ""), "Not Saved! - Error")
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Returns False at the first failed check, after showing a popup. The checks run in this
    ''' order: customer code, customer name, start date. It also normalises the input: non-numeric
    ''' amounts become 0, and the predicted closing date is recalculated from the start date. For
    ''' example, 2 Weeks gives the start date plus 14 days.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtBpCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If

        If Trim(txtBPName.Text) = "" Then
            ShowPopupMessage("Please enter an customer name.", "No Customer Selected")
            Return False
        End If

        If Not IsDate(txtStartDate.Text) Then
            ShowPopupMessage("Please enter a valid start date.", "Invalid Entry!")
            Return False
        End If

        ' This must run before the CDbl on the next line, which would throw on non-numeric text.
        If Not IsNumeric(txtProdictedClosing.Text) Then txtProdictedClosing.Text = 0
        If CDbl(txtProdictedClosing.Text) <> 0 Then
            ' A unit other than Months, Weeks or Days leaves the predicted date box as it was.
            Select Case cboProdictedClosing.SelectedValue
                Case "Months"
                    txtPredictedClosingDate.Text = Format(DateAdd(DateInterval.Month, CDbl(txtProdictedClosing.Text), CDate(txtStartDate.Text)), "MM/dd/yyyy")
                Case "Weeks"
                    txtPredictedClosingDate.Text = Format(DateAdd(DateInterval.Day, CDbl(txtProdictedClosing.Text) * 7, CDate(txtStartDate.Text)), "MM/dd/yyyy")
                Case "Days"
                    txtPredictedClosingDate.Text = Format(DateAdd(DateInterval.Day, CDbl(txtProdictedClosing.Text), CDate(txtStartDate.Text)), "MM/dd/yyyy")
            End Select
        Else
            txtPredictedClosingDate.Text = ""
        End If

        ' The box text is replaced with 0, which the user sees, so the CDbl calls in btnPost_Click
        ' cannot fail on these fields.
        If Not IsNumeric(txtPotentialAmount.Text) Then txtPotentialAmount.Text = 0
        If Not IsNumeric(txtWeightedAmount.Text) Then txtWeightedAmount.Text = 0
        If Not IsNumeric(txtGrossProfit.Text) Then txtGrossProfit.Text = 0
        If Not IsNumeric(txtGrossProfitTotal.Text) Then txtGrossProfitTotal.Text = 0


        Return True
    End Function
    ''' <summary>
    ''' Goes back to the list page exactly as Cancel does.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("SalesOpportunityListForm.aspx")
    End Sub
    ''' <summary>
    ''' CommandArgument is expected as "polID;type;bomID". Fewer than three parts throws
    ''' IndexOutOfRangeException. For type FG with a bomID above 0, the delete matches on bomID and
    ''' is limited to the session's transNo and usercd; any other argument deletes by polID. A
    ''' non-numeric bomID makes the "&gt; 0" comparison throw.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim sql As String = ""
        Dim clsBase As New BasePage
        Dim values As String = (TryCast(sender, LinkButton)).CommandArgument.ToString()
        Dim ItemValues() As String = values.Split(";")
        Dim polID As String = ItemValues(0)
        Dim arg_type As String = ItemValues(1)
        Dim arg_bomID As String = ItemValues(2)
        If arg_type = "FG" And arg_bomID > 0 Then
            sql = "Delete From purchaseorderl " &
                    "Where bomID='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(arg_bomID)) & "' " &
                    "      and transno='" & Session("transNo") & "'" &
                    "      and usercd = '" & Session("usercd") & "' "
            clsBase.RunSQL(sql, Session("dbName"))

        Else
            sql = "Delete From purchaseorderl " &
                    "Where polID='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(polID)) & "' "
            clsBase.RunSQL(sql, Session("dbName"))
        End If

        SaveSession()
        ' Redirecting to the same URL turns the postback into a fresh GET, so Page_Load rebuilds
        ' the lists and the data from the database.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
    ''' <summary>
    ''' Calls the client-side AlertMessage function with both strings inside single-quoted literals.
    ''' RegisterClientScriptBlock keeps only the first block for a given type and key, so only one
    ''' "Alert" popup is emitted per request.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub
    ''' <summary>
    ''' Clears Session("insID") and puts the form back into blank, editable entry mode with Post and
    ''' Cancel showing.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("insID") = ""
        InitializeSession()
        ClearFields()
        EnableFields(True)
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnAddStage.Visible = False
        lnkSearchCustomer.Style("display") = "inline"

    End Sub

    ''' <summary>
    ''' Adds one stage line to the current opportunity. A validation failure writes lblNote and
    ''' re-opens the dialog through ShowEditPop. A closing date is optional; text that cannot be
    ''' parsed is stored as NULL.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Dim count As Integer
        Dim clsBase As New BasePage
        Dim sql As String = ""
        Dim dt As New DataTable
        Dim d_maxDate As Date?

        If Not IsDate(txtStageStart.Text) Then
            lblNote.Text = "Please enter a valid schedule date."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowEditPop();", True)
            Exit Sub
        End If


        If Not IsDate(txtStageClosing.Text) Then
            ' An empty or unparseable closing date is stored as NULL instead of being rejected.
            d_maxDate = Nothing
        Else
            d_maxDate = CDate(txtStageClosing.Text)
        End If
        ' "0" is the value of the blank item that PopulateSalesEmployee puts first.
        If cboStageSalesEmployee.SelectedValue = "0" Then
            lblNote.Text = "Please select a sales employee."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowEditPop();", True)
            Exit Sub
        End If

        If Not IsNumeric(txtStageClosingPercentage.Text) Then txtStageClosingPercentage.Text = 0
        If Not IsNumeric(txtStagePotentialAmount.Text) Then txtStagePotentialAmount.Text = 0
        If Not IsNumeric(txtStageWeightedAmount.Text) Then txtStageWeightedAmount.Text = 0

        count = 0

        dt = New DataTable
        sql = "SELECT ifnull(MAX(line),0) as maxline from SalesOpportunityStage where OpprId='" & Session("OpprId") & "' "

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))
        If dt.Rows.Count = 0 Then
            count = 1
        Else
            For Each row1 In dt.Rows
                count = CInt(row1("maxline")) + 1
                Exit For
            Next
        End If

        sql = "Insert Into SalesOpportunityStage (" &
                "   OpprId, " &
                "   Line, " &
                "   SlpCode, " &
                "   OpenDate, " &
                "   CloseDate, " &
                "   Step_Id, " &
                "   ClosePrcnt, " &
                "   MaxSumLoc, " &
                "   MaxSumSys, " &
                "   isActive, " &
                "   dtAdded, " &
                "   addedByUser " &
                ") values (" &
                "   '" & Session("OpprId") & "', " &
                "   '" & count & "', " &
                "   '" & Replace(cboStageSalesEmployee.SelectedValue, "'", "''") & "', " &
                "   '" & Format(CDate(txtStageStart.Text), "yyyy-MM-dd HH:mm:ss") & "', " &
                "   " & IIf(IsNothing(d_maxDate), "null", "'" & Format(d_maxDate, "yyyy-MM-dd") & "'") & "," &
                "   '" & Replace(cboStageStage.SelectedValue, "'", "''") & "', " &
                "   '" & CDbl(txtStageClosingPercentage.Text) & "', " &
                "   '" & CDbl(txtStagePotentialAmount.Text) & "', " &
                "   '" & CDbl(txtStageWeightedAmount.Text) & "', " &
                "   1, " &
                "   now(), " &
                "   '" & Session("usercd") & "' " &
                ")"

        Try
            clsBase.RunSQL(sql, Session("dbName"))

            ' The header's CloPrcnt is recalculated as the highest ClosePrcnt among the active
            ' stages. With stages at 20, 50 and 35 it becomes 50, and with no active stages it
            ' becomes 0.
            sql = "Update salesopprtunity set " &
                    "   CloPrcnt=ifnull((SELECT MAX(ClosePrcnt) from SalesOpportunityStage where isactive=1 and OpprId='" & Session("OpprId") & "'),0) " &
                    "Where OpprId='" & Session("OpprId") & "'"
            clsBase.RunSQL(sql, Session("dbName"))

            cboStageSalesEmployee.SelectedIndex = 0
            txtStageStart.Text = ""
            txtStageClosing.Text = ""
            cboStageStage.SelectedIndex = 0
            txtStageClosingPercentage.Text = ""
            txtStagePotentialAmount.Text = ""
            txtStageWeightedAmount.Text = ""

            ' The redirect reloads the page with a GET, so the stage grid and the header show the
            ' new line and the new percentage.
            Response.Redirect(Request.Url.AbsoluteUri)
        Catch ex As Exception
            ShowPopupMessage("An issue occurred:" & Replace(ex.Message, "'", ""), "Not Saved! - Error")
        End Try
    End Sub

    ''' <summary>
    ''' Makes the loaded record editable. Session("OpprId") is still set, so the next Post takes the
    ''' update path.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnAddStage.Visible = True

    End Sub

    Public Sub InitializeSession()

    End Sub

    Public Sub GetSession()

    End Sub

    Public Sub SaveSession()

    End Sub
    ''' <summary>
    ''' The search text is escaped once and used twice: as a substring match on the item name and as
    ''' an exact match on the code. Only active items are listed, ordered by name; for example,
    ''' "bolt" would match a name such as "Hex Bolt". The results are bound to the grid and the
    ''' search popup is shown again.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""
        Dim searchText As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearchItem.Text))

        sql = "select itmnme, " &
                       "       itmcode " &
                       "From Item i " &
                       "where (itmnme like '%" & searchText & "%' " &
                       "        or itmcode = '" & searchText & "') " &
                       "   and ( (i.isactive = 1) ) " &
                       "Order by itmnme "

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged

    End Sub
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""

        ' Backslashes are doubled before EscapeString doubles them again. For an input of a\b, the
        ' SQL literal reads a\\b after MySQL parses it, and LIKE, which uses backslash as its
        ' escape character, then matches a literal a\b.
        sql = "select customerName as customerName, " &
                       "       code " &
                       "From customer " &
                       " where customerName like '%" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " &
                       "Order by customerName "

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub
    ''' <summary>
    ''' Relies on the grid column order: cell 0 holds the code and cell 1 the name. Cell text is
    ''' HTML-encoded when rendered, so the name is decoded (for example &amp;amp; back to &amp;)
    ''' before it goes into the box.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged

        Dim code As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim name As String = gvCustomerList.SelectedRow.Cells(1).Text

        txtBpCode.Text = code
        txtBPName.Text = Web.HttpUtility.HtmlDecode(name)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub
    ''' <summary>
    ''' Lists the active stages of the opportunity shown in txtOpportunityNo. Left joins show a
    ''' blank description or employee name when the stage number or employee code has no match. Rows
    ''' are ordered by dtadded, the time each stage was added, not by Line.
    ''' </summary>
    Public Sub PopulateItems()
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sql As String = ""

        sql = "select p.OpprId, " &
                   "   p.Line, " &
                   "   p.SlpCode, " &
                   "   ifnull(e.sempnm,'') as sempnm, " &
                   "   p.OpenDate, " &
                   "   p.CloseDate, " &
                   "   p.Step_Id, " &
                   "   ifnull(s.Descript,'') as Descript, " &
                   "   p.ClosePrcnt, " &
                   "   p.MaxSumLoc, " &
                   "   p.MaxSumSys " &
                   "From SalesOpportunityStage p " &
                   "Left Join OpportunityStage s on s.num=p.Step_Id " &
                   "Left Join salesemp e on e.sempcd=p.SlpCode " &
                   "Where p.isActive=1" &
                   "    and p.OpprId='" & Trim(txtOpportunityNo.Text) & "' " &
                   "Order by p.dtadded "

        dt = clsBase.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()


    End Sub



End Class
