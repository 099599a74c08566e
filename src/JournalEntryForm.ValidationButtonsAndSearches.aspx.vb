' Validates a journal entry form before posting, derives the next transaction and draft numbers
' per branch from the JEH table, switches the header fields and the line grid between editable and
' read-only, and runs the customer, account and dimension searches that fill popup grids. Each
' search handler and number generator builds SQL text (using ifnull, unsigned casts and Limit),
' passes user input through SqlText, runs it with BasePage.GetSQLQuery against the database named
' in Session("dbName"), then binds the result and registers a client script that opens a popup.
' The New and Edit handlers share one pattern: enable the fields, show Post, Save as Draft and
' Cancel, hide New and Edit, then call EnableDisableGvList(True) so the grid rows match the
' header. User messages go through ShowPopupMessage, which queues a call to the client
' AlertMessage function.
Imports System.Data
Imports System.Web.Services
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports QCore
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Web.UI.HtmlControls

Partial Public Class JournalEntryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Escapes a value for a quoted SQL literal by doubling each backslash and then each single
    ''' quote, so a\b'c becomes a\\b''c.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Replace(Replace(CStr(value), "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first failure: one popup is shown and
    ''' False is returned. True comes back only when every check passes.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        Dim mb As String = IsDate(txtPostingDate.Text)
        ' A date that cannot be parsed falls back to Date.MinValue. The matching IsDate check
        ' below runs before the value is compared, so MinValue never reaches a future-date test.
        ' Formatting as MM/dd/yyyy and parsing again keeps only the calendar date.
        Dim postDate As Date = If(IsDate(txtPostingDate.Text), CDate(Format(CDate(txtPostingDate.Text), "MM/dd/yyyy")), Date.MinValue)
        Dim documentDate As Date = If(IsDate(txtDocumentDate.Text), CDate(Format(CDate(txtDocumentDate.Text), "MM/dd/yyyy")), Date.MinValue)
        ' The line count is checked first: a grid with no lines has no footer row to read.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item line first before posting.", "No Item found!")
            Return False
        End If
        Dim footerRow As GridViewRow = gvList.FooterRow
        Dim lblTotalDebit As Literal = CType(footerRow.FindControl("litTotalDebit"), Literal)
        Dim lblTotalCredit As Literal = CType(footerRow.FindControl("litTotalCredit"), Literal)
        ' The footer totals are compared as rendered text, not as numbers. Both literals must be
        ' formatted the same way for equal amounts to match.
        If lblTotalDebit.Text <> lblTotalCredit.Text Then
            ShowPopupMessage("Total Debit and Credit are Not Equal", "Error!")
            Return False
        End If

        If IsDate(txtPostingDate.Text) = False Then
            ShowPopupMessage("Please enter a valid posting date.", "Invalid Entry!")
            Return False
        End If
        ' DateDiff counts days from the posting date to today, so a negative result means a later
        ' date. With today 03/10, a posting date of 03/12 gives -2 and fails, and 03/10 gives 0
        ' and passes.
        If DateDiff(DateInterval.DayOfYear, postDate.Date, Now.Date) < 0 Then
            ShowPopupMessage("Posting date cannot be a future date.", "Invalid Entry!")
            Return False
        End If
        ' The due date only has to parse as a date. No range rule is applied to it.
        If IsDate(txtDueDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If
        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If
        If DateDiff(DateInterval.DayOfYear, documentDate.Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If
        ' Trim makes a whitespace-only entry count as empty.
        If Trim(txtRemarks.Text) = "" Then
            ShowPopupMessage("Please enter a remarks.", "No Entry!")
            Return False
        End If
        If Trim(txtRef1.Text) = "" Then
            ShowPopupMessage("Please enter ref 1.", "No Entry!")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Casts the last six characters of each transNo in the session branch to an unsigned number
    ''' and takes the maximum. ifnull turns a branch with no entries into 0. The result is that
    ''' maximum plus one, padded to six digits: branch 01 with a maximum of 41 gives JE-01-000042.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim maxTrans As Long = 0
        Dim _base As New BasePage
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM JEH where brcode='" & SqlText(Session("brcode")) & "'"
        dt = _base.GetSQLQuery(strSQL, Session("dbName"))
        ' The aggregate query returns a single row, so only the first row is read.
        For Each row In dt.Rows
            maxTrans = row("MaxTrans")
            Exit For
        Next
        GenerateNewTransNo = "JE-" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0")
    End Function
    ''' <summary>
    ''' Works like GenerateNewTransNo, but over DraftNo. The prefix is joined to the branch code
    ''' without a hyphen, so branch 01 with a maximum of 7 gives DRAFT-JE01-000008.
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim maxTrans As Long = 0
        Dim _base As New BasePage
        strSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM JEH where brcode='" & SqlText(Session("brcode")) & "'"
        dt = _base.GetSQLQuery(strSQL, Session("dbName"))
        For Each row In dt.Rows
            maxTrans = row("MaxTrans")
            Exit For
        Next
        GenerateNewDraftNo = "DRAFT-JE" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0")
    End Function
    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Leaves for the default page one folder up. Nothing on the form is saved first.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("../default.aspx")
    End Sub

    ''' <summary>
    ''' Heading and message are placed inside single-quoted JavaScript arguments. ScriptManager
    ''' keeps only the first block registered under the "Alert" key in a request, so one popup
    ''' appears per postback.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub
    ''' <summary>
    ''' Puts the form into a new-entry state. The header dates default to today, which passes the
    ''' future-date checks in ValidateFields. EnableDisableGvList runs last, so it applies to
    ''' whatever rows exist after the reset.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        txtTransNo.Text = ""
        PopulateItems(Nothing)
        ClearFields()
        EnableFields(True)
        txtPostingDate.Text = Format(CDate(Now), "MM/dd/yyyy")
        txtDueDate.Text = Format(CDate(Now), "MM/dd/yyyy")
        txtDocumentDate.Text = Format(CDate(Now), "MM/dd/yyyy")
        txtTransNo.Text = ""
        lblStatus.Text = "New"
        ' The New button is looked up inside ActionPanel with TryCast and hidden only when it is
        ' found, so a missing control causes no error.
        Dim btnNew = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
        If Not (IsNothing(btnNew)) Then btnNew.Visible = False
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        btnPrints.Disabled = True
        btnEdit.Visible = False
        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Sets the same button and grid state as a new entry but clears nothing, so the loaded entry,
    ''' its number and its lines stay in place for editing.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        btnPrints.Disabled = True
        Dim btnNew = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
        If Not (IsNothing(btnNew)) Then btnNew.Visible = False
        btnEdit.Visible = False
        EnableDisableGvList(True)
    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim _base As New BasePage
        Dim sqlQuery As String = ""
        Dim strFilterforeign As String = ""
        ' The currency limit applies only when both session flags agree: filtering is on
        ' (Q_FilterFRGN = "Y") and the user's U_AllowPoFrgn is "N". Only then is the list narrowed
        ' to customers whose currencyCode is PHP.
        If Session("Q_FilterFRGN") = "Y" Then
            If Session("U_AllowPoFrgn") = "N" Then
                strFilterforeign = strFilterforeign & " and currencyCode = 'PHP' "
            End If
        End If
        ' The search text is wrapped in % on both sides, so it matches anywhere in the name. Empty
        ' text lists every customer, ordered by name. The optional currency filter is inserted
        ' before the Order by clause and starts with a space.
        sqlQuery = "select customername as customerName," &
                         "        code," &
                         "        ifnull(paymentTerms,'') as paymentTerms," &
                         "        ifnull(currencyCode,'PHP') as currencyCode," &
                         "        ifnull(groupCode,'') as groupCode From customer " &
                         " where customername like '%" & Trim(SqlText(txtSearchCustomer.Text.Replace("\", "\\"))) & "%' " & strFilterforeign & "Order by customername "
        dt = _base.GetSQLQuery(sqlQuery, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ' The popup script is registered after DataBind, so the grid already holds the results
        ' when the client shows it.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub
    ''' <summary>
    ''' Selecting a customer here only registers the script that closes the search popup.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Searches the oact accounts table, keeping only rows with Postable = 'Y' and validFor = 'N'
    ''' whose code or name contains the text. It returns at most 20 rows, ordered by code. The
    ''' columns are aliased itmcode and itmnme for gvItemList. The commented-out account-prefix
    ''' condition is sent inside the SQL text as a comment and has no effect.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim _base As New BasePage
        Dim sqlQuery As String = ""
        Dim strFilterforeign As String = ""

        sqlQuery = "select acctCode as itmcode,        acctName as itmnme From oact " &
            " where Postable = 'Y'     and validFor = 'N'" &
            "     /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/" &
            "     and (acctCode like '%" & Trim(SqlText(txtSearchItem.Text.Replace("\", "\\"))) & "%'" &
            "         or acctName like '%" & Trim(SqlText(txtSearchItem.Text.Replace("\", "\\"))) & "%') Order by acctCode Limit 20 "


        dt = _base.GetSQLQuery(sqlQuery, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub
    ''' <summary>
    ''' Sets Enabled and CssClass on every line control in gvList: gvTextEdit when enabled, gvText
    ''' when not. Active user-defined fields for the g_TableNameLine table come from OUDF. Each row
    ''' must contain every fixed control named below and one control per matching user-defined
    ''' field, because DirectCast of a missing control leaves Nothing, and setting a property on it
    ''' throws.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean) 'ftn purposes for gvList
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim _base As New BasePage
        Dim dtUDF As New DataTable
        Dim isNotEmptyHDR As Integer = 0
        strSQL = "Select tableID," &
                "        fieldID," &
                "        aliasID," &
                "        descr," &
                "        datatype," &
                "        structureType," &
                "        typeSize," &
                "        validationType," &
                "        isActive," &
                "        notNull from OUDF Where isActive = 1 " &
                "   and tableID = '" & SqlText(g_TableNameLine) & "' "
        ' The user-defined field list is read once per call, before the row loop, so the cost does
        ' not grow with the number of grid rows.
        dtUDF = _base.GetSQLQuery(strSQL, Session("dbname"))
        For Each row As GridViewRow In Me.gvList.Rows
            Dim lblTypeNo As Label = DirectCast(row.FindControl("lblType"), Label)
            Dim txtControlAcct As TextBox = DirectCast(row.FindControl("txtControlAcct"), TextBox)
            Dim txtDebitFC As TextBox = DirectCast(row.FindControl("txtDebitFC"), TextBox)
            Dim txtCreditFC As TextBox = DirectCast(row.FindControl("txtCreditFC"), TextBox)
            Dim txtDebit As TextBox = DirectCast(row.FindControl("txtDebit"), TextBox)
            Dim txtCredit As TextBox = DirectCast(row.FindControl("txtCredit"), TextBox)
            Dim txtDebitSC As TextBox = DirectCast(row.FindControl("txtDebitSC"), TextBox)
            Dim txtCreditSC As TextBox = DirectCast(row.FindControl("txtCreditSC"), TextBox)
            Dim txtRemarks As TextBox = DirectCast(row.FindControl("txtRemarks"), TextBox)
            Dim txtRef1 As TextBox = DirectCast(row.FindControl("txtRef1"), TextBox)
            Dim txtRef2 As TextBox = DirectCast(row.FindControl("txtRef2"), TextBox)
            Dim txtRef3 As TextBox = DirectCast(row.FindControl("txtRef3"), TextBox)
            Dim txtTaxAmount As TextBox = DirectCast(row.FindControl("txtTaxAmount"), TextBox)
            Dim txtBaseAmount As TextBox = DirectCast(row.FindControl("txtBaseAmount"), TextBox)
            Dim txtOcrCode As TextBox = DirectCast(row.FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = DirectCast(row.FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = DirectCast(row.FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = DirectCast(row.FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = DirectCast(row.FindControl("txtOcrCode5"), TextBox)
            Dim cboGvTaxCode As DropDownList = DirectCast(row.FindControl("cboGvTaxCode"), DropDownList)
            txtControlAcct.Enabled = mEnable
            txtDebitFC.Enabled = mEnable
            txtCreditFC.Enabled = mEnable
            txtDebit.Enabled = mEnable
            txtCredit.Enabled = mEnable
            txtDebitSC.Enabled = mEnable
            txtCreditSC.Enabled = mEnable
            txtRemarks.Enabled = mEnable
            txtRef1.Enabled = mEnable
            txtRef2.Enabled = mEnable
            txtRef3.Enabled = mEnable
            txtTaxAmount.Enabled = mEnable
            txtBaseAmount.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            cboGvTaxCode.Enabled = mEnable
            ' Each user-defined field control is found by naming rule. A validationType of N means
            ' a TextBox named txt plus the aliasID, and V means a DropDownList named cboU_ plus
            ' the aliasID. The A and N data types are handled the same way. Other data types or
            ' validation types are skipped.
            For Each rowUDF In dtUDF.Rows
                If rowUDF("dataType") = "A" Then
                    Select Case rowUDF("validationType")
                        Case "N"
                            Dim txti = DirectCast(row.FindControl("txt" & rowUDF("aliasID")), TextBox)
                            txti.Enabled = mEnable
                        Case "V"
                            Dim cboi = DirectCast(row.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                            cboi.Enabled = mEnable
                    End Select
                ElseIf rowUDF("dataType") = "N" Then
                    Select Case rowUDF("validationType")
                        Case "N"
                            Dim txti = DirectCast(row.FindControl("txt" & rowUDF("aliasID")), TextBox)
                            txti.Enabled = mEnable
                        Case "V"
                            Dim cboi = DirectCast(row.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                            cboi.Enabled = mEnable
                    End Select
                End If
            Next
            ' Styling is applied apart from Enabled, so the look follows mEnable through the same
            ' naming rules for user-defined field controls.
            If mEnable = True Then
                txtControlAcct.CssClass = "gvTextEdit"
                txtDebitFC.CssClass = "gvTextEdit"
                txtCreditFC.CssClass = "gvTextEdit"
                txtDebit.CssClass = "gvTextEdit"
                txtCredit.CssClass = "gvTextEdit"
                txtDebitSC.CssClass = "gvTextEdit"
                txtCreditSC.CssClass = "gvTextEdit"
                txtRemarks.CssClass = "gvTextEdit"
                txtRef1.CssClass = "gvTextEdit"
                txtRef2.CssClass = "gvTextEdit"
                txtRef3.CssClass = "gvTextEdit"
                txtTaxAmount.CssClass = "gvTextEdit"
                txtBaseAmount.CssClass = "gvTextEdit"
                txtOcrCode.CssClass = "gvTextEdit"
                txtOcrCode2.CssClass = "gvTextEdit"
                txtOcrCode3.CssClass = "gvTextEdit"
                txtOcrCode4.CssClass = "gvTextEdit"
                txtOcrCode5.CssClass = "gvTextEdit"
                cboGvTaxCode.CssClass = "gvTextEdit"
                For Each rowUDF In dtUDF.Rows
                    If rowUDF("dataType") = "A" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txti = DirectCast(row.FindControl("txt" & rowUDF("aliasID")), TextBox)
                                txti.CssClass = "gvTextEdit"
                            Case "V"
                                Dim cboi = DirectCast(row.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                cboi.CssClass = "gvTextEdit"
                        End Select
                    ElseIf rowUDF("dataType") = "N" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txti = DirectCast(row.FindControl("txt" & rowUDF("aliasID")), TextBox)
                                txti.CssClass = "gvTextEdit"
                            Case "V"
                                Dim cboi = DirectCast(row.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                cboi.CssClass = "gvTextEdit"
                        End Select
                    End If
                Next
            Else
                txtControlAcct.CssClass = "gvText"
                txtDebitFC.CssClass = "gvText"
                txtCreditFC.CssClass = "gvText"
                txtDebit.CssClass = "gvText"
                txtCredit.CssClass = "gvText"
                txtDebitSC.CssClass = "gvText"
                txtCreditSC.CssClass = "gvText"
                txtRemarks.CssClass = "gvText"
                txtRef1.CssClass = "gvText"
                txtRef2.CssClass = "gvText"
                txtRef3.CssClass = "gvText"
                txtTaxAmount.CssClass = "gvText"
                txtBaseAmount.CssClass = "gvText"
                txtOcrCode.CssClass = "gvText"
                txtOcrCode2.CssClass = "gvText"
                txtOcrCode3.CssClass = "gvText"
                txtOcrCode4.CssClass = "gvText"
                txtOcrCode5.CssClass = "gvText"
                cboGvTaxCode.CssClass = "gvText"
                For Each rowUDF In dtUDF.Rows
                    If rowUDF("dataType") = "A" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txti = DirectCast(row.FindControl("txt" & rowUDF("aliasID")), TextBox)
                                txti.CssClass = "gvText"
                            Case "V"
                                Dim cboi = DirectCast(row.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                cboi.CssClass = "gvText"
                        End Select
                    ElseIf rowUDF("dataType") = "N" Then
                        Select Case rowUDF("validationType")
                            Case "N"
                                Dim txti = DirectCast(row.FindControl("txt" & rowUDF("aliasID")), TextBox)
                                txti.CssClass = "gvText"
                            Case "V"
                                Dim cboi = DirectCast(row.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                cboi.CssClass = "gvText"
                        End Select
                    End If
                Next
            End If

        Next
    End Sub
    ''' <summary>
    ''' Searches cost centers within the dimension given in txtDimCode. The code matches as a prefix
    ''' (no leading %) and the name matches anywhere. The parentheses make the dimcode condition
    ''' apply to both. The value of txtRow is returned as a constant iRow column, so every result
    ''' row carries it.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim _base As New BasePage
        Dim sqlQuery As String = ""

        sqlQuery = "select prcCode as prcCode," &
                            "        prcName," &
                            "        dimcode," &
                            "         '" & SqlText(txtRow.Text) & "' as iRow " &
                            " From costcenter " &
                            " where (prcCode like '" & Trim(SqlText(txtSearchDimension.Text.Replace("\", "\\"))) & "%' " &
                            "   or prcName like '%" & Trim(SqlText(txtSearchDimension.Text.Replace("\", "\\"))) & "%') " &
                            "   and dimcode='" & SqlText(txtDimCode.Text) & "' Order by prcName "
        dt = _base.GetSQLQuery(sqlQuery, Session("dbName"))
        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        ' The grid is made visible before the popup script is registered, so the bound results
        ' render inside the popup.
        gvDimensionList.Visible = True
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

End Class
