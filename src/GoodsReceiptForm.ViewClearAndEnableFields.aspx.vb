' Loads one goods receipt header from greceipth into this page's controls, clears those controls,
' and switches whether they can be edited. Each of the three routines gets the user-defined field
' list from CustomFields(g_TableName). Each then finds that field's control inside pnlUDF by the
' prefix "txtU_" or "cboU_" plus its aliasID, so those controls must already exist in pnlUDF.
' ViewData looks up the record typed in txtTransNo, matching draftno when Session("stat") is DRAFT
' and transNo otherwise.
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the header controls and the user-defined field controls from the first matching
    ''' greceipth row; when no row matches, the controls keep their current values.
    ''' </summary>
    Sub ViewData()
        Dim oDB As New BasePage
        Dim odt As New DataTable
        Dim strSQL As String = ""
        Dim sCols As String = ""
        Dim odtCustom As New DataTable
        odtCustom = CustomFields(g_TableName)
        ' Builds a comma-terminated column list, so aliases A and B give "ifnull(U_A,'') as
        ' U_A,ifnull(U_B,'') as U_B,". The trailing comma is needed because the list sits between
        ' "ttlqty," and the addedByuser column. With no custom fields the list is empty and the
        ' query still holds together.
        For Each odr In odtCustom.Rows
            If Trim(sCols) = "" Then
                sCols = "ifnull(U_" & odr("aliasID") & ",'') as U_" & odr("aliasID") & ","
            Else
                sCols = sCols & "ifnull(U_" & odr("aliasID") & ",'') as U_" & odr("aliasID") & ","
            End If
        Next
        ' UCase lets "draft" in any letter case pick the draft branch, which filters on draftno
        ' instead of transNo.
        If UCase(Session("stat")) = "DRAFT" Then
            ' The CASE turns approvalStat codes 1 to 4 into text, and any other code or a null
            ' comes back as an empty string.
            strSQL = "select " & _
                    "   transno, " & _
                    "   brcode, " & _
                    "   status, " & _
                    "   transDate, " & _
                    "   issuetype, " & _
                    "   docReference, " & _
                    "   documentDate, " & _
                    "   ifnull(toWarehouse, '') as toWarehouse, " & _
                    "   remarks, " & _
                    "   ttlqty, " & _
                    sCols & _
                    "   ifnull(addedByuser,'') as addedByuser, " & _
                    "   ifnull(dtAdded,'') as dtAdded, " & _
                    "   ifNUll((Case approvalStat " & _
                    "           when 1 then 'Pending' " & _
                    "           when 2 then 'Approved' " & _
                    "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
                    "           Else '' " & _
                    "           End),'') as approvalStat From greceipth Where draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        Else
            strSQL = "select " & _
                   "   transno, " & _
                   "   brcode, " & _
                   "   status, " & _
                   "   transDate, " & _
                   "   issuetype, " & _
                   "   docReference, " & _
                   "   documentDate, " & _
                   "   ifnull(toWarehouse, '') as toWarehouse, " & _
                   "   remarks, " & _
                   "   ttlqty, " & _
                   sCols & _
                   "   ifnull(addedByuser,'') as addedByuser, " & _
                   "   ifnull(dtAdded,'') as dtAdded, " & _
                   "   ifNUll((Case approvalStat " & _
                   "           when 1 then 'Pending' " & _
                   "           when 2 then 'Approved' " & _
                   "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
                   "           Else '' " & _
                   "           End),'') as approvalStat From greceipth Where transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End If

        odt = oDB.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first row is used, because the loop ends with Exit For.
        For Each odr In odt.Rows
            lblStatus.Text = odr("status")
            cboType.SelectedValue = odr("issuetype")
            txtTransDate.Text = Format(CDate(odr("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The popover text strips single quotes from the user name and joins its two parts
            ' with an HTML break. The date part stays blank when dtAdded is not a date, as when
            ' ifnull turned a null into ''.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(odr("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(odr("dtAdded")), Format(CDate(odr("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            lblApprovalStatus.Text = odr("approvalStat")
            lblAddedByUser.Text = odr("addedByuser")
            txtTransDate.Text = Format(CDate(odr("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = odr("remarks")
            txtDocReference.Text = odr("docReference")
            ' toWarehouse comes back as '' rather than null. The value must still be one of the
            ' dropdown's items, or ASP.NET throws when SelectedValue is set.
            cboToWarehouse.SelectedValue = odr("toWarehouse")
            ' documentDate is not wrapped in ifnull, so a DBNull check is needed before CDate.
            If Not IsDBNull(odr("documentDate")) Then txtDocumentDate.Text = Format(CDate(odr("documentDate")), "MM/dd/yyyy")

            For Each odrCust In odtCustom.Rows
                If Trim(sCols) = "" Then
                    sCols = "ifnull(U_" & odrCust("aliasID") & ",'') as U_" & odrCust("aliasID") & ","
                Else
                    sCols = sCols & "ifnull(U_" & odrCust("aliasID") & ",'') as U_" & odrCust("aliasID") & ","
                End If
                ' For text-type fields ("A"), the raw column value goes into the text box or
                ' selects the dropdown item. Fields with any other validationType are left alone.
                If odrCust("dataType") = "A" Then
                    Select Case odrCust("validationType")
                        Case "N"
                            Dim ptxtAlpha As TextBox = pnlUDF.FindControl("txtU_" & odrCust("aliasID"))
                            ptxtAlpha.Text = odr("U_" & odrCust("aliasID"))
                        Case "V"
                            Dim pCombo As DropDownList = pnlUDF.FindControl("cboU_" & odrCust("aliasID"))
                            pCombo.SelectedValue = odr("U_" & odrCust("aliasID"))
                    End Select
                ElseIf odrCust("dataType") = "N" Then
                    Select Case odrCust("validationType")
                        Case "N"
                            Dim ptxtAlpha As TextBox = pnlUDF.FindControl("txtU_" & odrCust("aliasID"))
                            ' For numeric fields, the '' that ifnull gives for a null becomes 0
                            ' before DisplayPrice formats it.
                            ptxtAlpha.Text = DisplayPrice(If(odr("U_" & odrCust("aliasID")) = "", 0, odr("U_" & odrCust("aliasID"))))

                        Case "V"
                            Dim pCombo As DropDownList = pnlUDF.FindControl("cboU_" & odrCust("aliasID"))
                            pCombo.SelectedValue = odr("U_" & odrCust("aliasID"))
                    End Select
                End If
            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the form for a new entry. The warehouse list goes back to its first item, while
    ''' cboType is left with no selection at all (index -1).
    ''' </summary>
    Sub ClearFields()
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        cboToWarehouse.SelectedIndex = 0
        txtDocumentDate.Text = ""
        cboType.SelectedIndex = -1
        txtDocReference.Text = ""
        txtRemarks.Text = ""
        lblTotalQty.Text = "0"
        txtNoofBox.Text = "0"
        lblStatus.Text = ""
        txtItemSerialNo.Text = ""

        Dim odtCustom As New DataTable
        odtCustom = CustomFields(g_TableName)
        For Each odrCust In odtCustom.Rows
            ' Unlike ViewData, this branches only on validationType, so text and numeric fields
            ' are cleared the same way.
            Select Case odrCust("validationType")
                Case "N"
                    Dim ptxtAlpha As TextBox = pnlUDF.FindControl("txtU_" & odrCust("aliasID"))
                    ptxtAlpha.Text = ""
                Case "V"
                    Dim pCombo As DropDownList = pnlUDF.FindControl("cboU_" & odrCust("aliasID"))
                    pCombo.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Locks or unlocks the editable header fields and every custom-field control. txtTransNo, the
    ''' labels and txtItemSerialNo are not touched, so they keep their current state.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboType.Enabled = mEnable
        cboToWarehouse.Enabled = mEnable
        txtDocReference.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtNoofBox.Enabled = mEnable

        Dim odtCustom As New DataTable
        odtCustom = CustomFields(g_TableName)

        For Each odrCust In odtCustom.Rows
            Select Case odrCust("validationType")
                Case "N"
                    Dim ptxtAlpha As TextBox = pnlUDF.FindControl("txtU_" & odrCust("aliasID"))
                    ptxtAlpha.Enabled = mEnable
                Case "V"
                    Dim pCombo As DropDownList = pnlUDF.FindControl("cboU_" & odrCust("aliasID"))
                    pCombo.Enabled = mEnable
            End Select
        Next
    End Sub

End Class
