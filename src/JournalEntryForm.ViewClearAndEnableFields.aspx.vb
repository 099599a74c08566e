' Loads one journal entry header from the JEH table into the page's form controls, resets those
' controls to defaults, and switches whether they can be edited. All three routines read the same
' custom-field definitions from CustomFields(g_TableName). Each one reaches a user-defined control
' in pnlUDF by the name "txtU_" or "cboU_" plus its aliasID, so those definitions must match the
' controls already built in the panel. ViewData matches the number typed in txtTransNo against
' either the draft number or the transaction number, depending on the session's "stat" value.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class JournalEntryForm
    Inherits System.Web.UI.Page

#Region "Subs"

    ''' <summary>
    ''' Fills the header and custom-field controls from a single JEH row, chosen by the number
    ''' currently in txtTransNo.
    ''' </summary>
    Sub ViewData()
        Dim oBase As New BasePage
        Dim oTable As New DataTable
        Dim mSQL As String = ""
        Dim mSQLSelect As String = ""
        Dim oTable2 As New DataTable

        ' Each custom field adds "ifnull(U_x,'') as U_x," for its aliasID x, so null values come
        ' back as empty strings; with no custom fields the list stays empty.
        oTable2 = CustomFields(g_TableName)
        For Each oRow In oTable2.Rows
            If Trim(mSQLSelect) = "" Then
                mSQLSelect = "ifnull(U_" & oRow("aliasID") & ",'') as U_" & oRow("aliasID") & ","
            Else
                mSQLSelect = mSQLSelect & "ifnull(U_" & oRow("aliasID") & ",'') as U_" & oRow("aliasID") & ","
            End If
        Next

        ' The custom-field list is spliced in between p.addedByuser and p.dtAdded, so its trailing
        ' comma is always followed by a column. approvalStat codes 1 to 4 become labels, and any
        ' other code or a null becomes an empty string.
        mSQL = "select " & _
                    "   transID, " & _
                    "   transno, " & _
                    "   brcode, " & _
                    "   status, " & _
                    "   postingDate, " & _
                    "   dueDate, " & _
                    "   docDate, " & _
                    "   ifnull(Origin,'') as Origin, " & _
                    "   ifnull(baseRef,'') as baseRef, " & _
                    "   ifnull(TemplateType,'') as TemplateType, " & _
                    "   ifnull(currencyCode,'') as currencyCode, " & _
                    "   ifnull(exchangeRate,'1') as exchangeRate, " & _
                    "   ifnull(remarks,'') as remarks, " & _
                    "   ifnull(p.ref1,'') as ref1, " & _
                    "   ifnull(p.ref2,'') as ref2, " & _
                    "   ifnull(p.ref3,'') as ref3, " & _
                    "   p.addedByuser, " & mSQLSelect & _
                    "   p.dtAdded, " & _
                    "   ifNUll((Case p.approvalStat " & _
                                "           when 1 then 'Pending' " & _
                                "           when 2 then 'Approved' " & _
                                "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
                                "           Else '' " & _
                                "           End),'') as approvalStat " & _
                                "From JEH p "

        ' The session value is upper-cased first, so "draft" or "Draft" also searches on draftno.
        ' Every other value, including no value at all, searches on transNo. The typed number is
        ' trimmed and escaped before it is concatenated into the query.
        If VB.UCase(Session("stat")) = "DRAFT" Then
            mSQL = mSQL & "Where p.draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        Else
            mSQL = mSQL & "Where p.transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End If

        oTable = oBase.GetSQLQuery(mSQL, Session("dbName"))
        ' Only the first returned row is used because of the Exit For below. If no row matches,
        ' every control keeps whatever it held before.
        For Each oRow In oTable.Rows
            lblStatus.Text = oRow("status")
            lblStatus.Attributes("title") = "Audit Trail"
            ' Apostrophes are stripped from the user name before it goes into the popover markup.
            ' Time uses hh with tt, a 12-hour clock with AM/PM.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(oRow("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(oRow("dtAdded")), Format(CDate(oRow("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = oRow("remarks")
            ' The three dates are shown as month/day/year, for example 03/07/2024.
            txtPostingDate.Text = Format(CDate(oRow("postingDate")), "MM/dd/yyyy")
            txtDueDate.Text = Format(CDate(oRow("dueDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(oRow("docDate")), "MM/dd/yyyy")
            lblTransID.Text = oRow("transID")
            txtRef1.Text = oRow("ref1")
            txtRef2.Text = oRow("ref2")
            txtRef3.Text = oRow("ref3")
            txtOrigin.Text = oRow("origin")
            txtOriginNo.Text = oRow("baseref")
            cboTemplateType.SelectedValue = oRow("TemplateType")
            ' A null exchange rate arrives as '1' from the query and is then formatted through
            ' DisplayPrice.
            txtExchangeRate.Text = DisplayPrice(oRow("exchangeRate"))
            cboCurrency.SelectedValue = oRow("currencyCode")
            lblApprovalStatus.Text = oRow("approvalStat")
            lblAddedByUser.Text = oRow("addedByuser")

            ' Custom fields of data type "A" are copied as they are, while type "N" values go
            ' through DisplayPrice. Any other data type or validation type leaves its control
            ' untouched.
            For Each oRowX In oTable2.Rows
                If oRowX("dataType") = "A" Then
                    Select Case oRowX("validationType")
                        Case "N"
                            Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oRowX("aliasID")), TextBox)
                            oTextBox.Text = oRow("U_" & oRowX("aliasID"))
                        Case "V"
                            Dim oDropDownList As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oRowX("aliasID")), DropDownList)
                            oDropDownList.SelectedValue = oRow("U_" & oRowX("aliasID"))
                    End Select
                ElseIf oRowX("dataType") = "N" Then
                    Select Case oRowX("validationType")
                        Case "N"
                            Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oRowX("aliasID")), TextBox)
                            oTextBox.Text = DisplayPrice(oRow("U_" & oRowX("aliasID")))
                        Case "V"
                            Dim oDropDownList As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oRowX("aliasID")), DropDownList)
                            oDropDownList.SelectedValue = oRow("U_" & oRowX("aliasID"))
                    End Select
                End If
            Next

            ' Stops after the first matching row.
            Exit For
        Next
       
    End Sub

    ''' <summary>
    ''' Resets the header to blank values, sets both dropdowns to their first item, and sets the
    ''' exchange rate to "1", the same default the query uses. Custom fields are cleared by
    ''' validation type alone, whatever their data type.
    ''' </summary>
    Sub ClearFields()
        Dim oTable2 As New DataTable

        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtPostingDate.text = ""
        txtDueDate.text = ""
        txtDocumentDate.text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        txtRef1.Text = ""
        txtRef2.Text = ""
        txtRef3.Text = ""
        txtRemarks.Text = ""

        txtOrigin.Text = ""
        txtOriginNo.Text = ""
        txtTransNo2.Text = ""
        cboTemplateType.SelectedIndex = 0
        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"

        lblTransID.Text = ""

        oTable2 = CustomFields(g_TableName)
        For Each oRowX In oTable2.Rows
            Select Case oRowX("validationType")
                Case "N"
                    Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oRowX("aliasID")), TextBox)
                    oTextBox.Text = ""
                Case "V"
                    Dim oDropDownList As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oRowX("aliasID")), DropDownList)
                    oDropDownList.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Sets Enabled on the editable header fields and on every custom-field control to mEnable.
    ''' Template type, origin and the transaction number fields are left as they were.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        Dim oTable2 As New DataTable

        txtPostingDate.Enabled = mEnable
        txtDueDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        ' These two labels are blanked on every call, so calling this after ViewData removes the
        ' approval status and added-by user it displayed.
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        txtRef1.Enabled = mEnable
        txtRef2.Enabled = mEnable
        txtRef3.Enabled = mEnable
        txtRemarks.Enabled = mEnable

        cboCurrency.Enabled = mEnable
        ' The exchange rate stays read-only whatever mEnable is.
        txtExchangeRate.Enabled = False

        oTable2 = CustomFields(g_TableName)
        For Each oRowX In oTable2.Rows
            Select Case oRowX("validationType")
                Case "N"
                    Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oRowX("aliasID")), TextBox)
                    oTextBox.Enabled = mEnable
                Case "V"
                    Dim oDropDownList As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oRowX("aliasID")), DropDownList)
                    oDropDownList.Enabled = mEnable
            End Select
        Next
    End Sub

#End Region

End Class
