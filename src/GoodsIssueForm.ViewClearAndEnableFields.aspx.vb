' Loads one goods issue header into this page, resets the page, and switches its editable controls
' on or off. All three methods read the custom field definitions from CustomFields(g_TableName)
' and find each field's control in pnlUDF by name: txtU_ plus aliasID when validationType is "N",
' and cboU_ plus aliasID when it is "V". ViewData selects from gissueh with one extra U_ column
' per custom field and copies the first returned row into the controls. Those custom field
' controls must already exist in pnlUDF, because each found control is used without a null check.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Drawing.Printing
Imports MySql.Data.MySqlClient
Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the header controls from gissueh, finding the record by draft number or by transaction
    ''' number depending on the session status.
    ''' </summary>
    Sub ViewData()
        Dim clsBase As New BasePage()
        Dim ds As New DataTable
        Dim sql As String = ""
        Dim mUDFFields As String = ""
        Dim mUserFields As String = ""
        Dim dsUDF As New DataTable
        dsUDF = CustomFields(g_TableName)

        ' Each custom field adds one aliased column with a trailing comma, so aliasID "Color"
        ' gives "ifnull(U_Color,'') as U_Color,". The comma is harmless because a fixed column
        ' always follows this list in both queries. A null value comes back as an empty string.
        For Each dr In dsUDF.Rows
            If Trim(mUserFields) = "" Then
                mUserFields = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                mUserFields &= "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If

        Next
        ' UCase makes the status check case-insensitive, so "draft" also matches. A draft is found
        ' by draftno and any other status by transno, both using the trimmed and escaped text of
        ' txtTransNo.
        If UCase(Session("stat")) = "DRAFT" Then
            ' approvalStat codes 1 to 4 become Pending, Approved, Rejected and For Edit; any other
            ' code, or a null, gives an empty string.
            sql = "select" & _
                    "    transno," & _
                    "    brcode," & _
                    "    status," & _
                    "    transDate," & _
                    "    issuetype," & _
                    "    docReference," & _
                    "    documentDate," & _
                    "    ifnull(fromwarehouse, '') as fromwarehouse," & _
                    "    remarks," & _
                    "    ttlqty, " & _
                    mUserFields & _
                    "   ifnull(addedByuser,'') as addedByuser," & _
                    "    ifnull(dtAdded,'') as dtAdded," & _
                    "    ifNUll((Case approvalStat" & _
                    "            when 1 then 'Pending'" & _
                    "            when 2 then 'Approved'" & _
                    "            when 3 then 'Rejected' when 4 then 'For Edit'" & _
                    "            Else ''" & _
                    "            End),'') as approvalStat From gissueh Where draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        Else

            sql = "select" & _
                    "    transno," & _
                    "    brcode," & _
                    "    status," & _
                    "    transDate," & _
                    "    issuetype," & _
                    "    docReference," & _
                    "    documentDate," & _
                    "    ifnull(fromwarehouse, '') as fromwarehouse," & _
                    "    remarks, " & _
                    mUserFields & _
                    "   ttlqty," & _
                    "    ifnull(addedByuser,'') as addedByuser," & _
                    "    ifnull(dtAdded,'') as dtAdded," & _
                    "    ifNUll((Case approvalStat" & _
                    "            when 1 then 'Pending'" & _
                    "            when 2 then 'Approved'" & _
                    "            when 3 then 'Rejected' when 4 then 'For Edit'" & _
                    "            Else ''" & _
                    "            End),'') as approvalStat From gissueh Where transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End If

        ' The query runs against the database named in Session("dbName").
        ds = clsBase.GetSQLQuery(sql, Session("dbName"))

        ' Only the first row is read, because the loop exits after it. When no row matches, every
        ' control keeps its current value.
        For Each dr In ds.Rows
            lblStatus.Text = dr("status")
            cboType.SelectedValue = dr("issuetype")
            txtTransDate.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The audit trail popup joins the adding user, with single quotes removed, to the
            ' added date formatted as day, short month, year, weekday and 12-hour time. A dtAdded
            ' that is not a valid date leaves the date part empty.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(dr("addedByUser"), "'", "") & _
                "</br>Date Added: " & If(IsDate(dr("dtAdded")), Format(CDate(dr("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            lblApprovalStatus.Text = dr("approvalStat")
            lblAddedByUser.Text = dr("addedByuser")
            txtRemarks.Text = dr("remarks").ToString()
            txtDocReference.Text = dr("docReference").ToString()
            cboFromWarehouse.SelectedValue = dr("fromwarehouse")
            ' A null document date leaves txtDocumentDate as it was rather than clearing it.
            If Not IsDBNull(dr("documentDate")) Then
                txtDocumentDate.Text = Format(CDate(dr("documentDate")), "MM/dd/yyyy")
            End If

            'UDF here
            For Each drUDF In dsUDF.Rows
                If Trim(mUserFields) = "" Then
                    mUserFields = "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                Else
                    mUserFields &= "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                End If

                ' Which control receives a custom value depends on validationType: "N" writes into
                ' the text box, and "V" selects the matching dropdown item.
                Select Case drUDF("dataType")
                    Case "A" 'Alphanumeric
                        Select Case drUDF("validationType")
                            Case "N"
                                Dim txtValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                                txtValue.Text = dr("U_" & drUDF("aliasID"))
                            Case "V"
                                Dim cboValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                                cboValue.SelectedValue = dr("U_" & drUDF("aliasID"))
                        End Select

                    Case "N" 'Numeric
                        Select Case drUDF("validationType")
                            Case "N"
                                Dim txtValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                                ' An empty numeric value is passed to DisplayPrice as 0, so a
                                ' blank numeric field is shown as zero.
                                txtValue.Text = DisplayPrice(If(dr("U_" & drUDF("aliasID")) = "", 0, dr("U_" & drUDF("aliasID"))))
                            Case "V"
                                Dim cboValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                                cboValue.SelectedValue = dr("U_" & drUDF("aliasID"))
                        End Select


                End Select

            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header controls and every custom field control to an empty state.
    ''' </summary>
    Sub ClearFields()
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        ' The warehouse list returns to its first item, while the issue type list is left with no
        ' selection at all (index -1).
        cboFromWarehouse.SelectedIndex = 0
        txtDocumentDate.Text = ""
        cboType.SelectedIndex = -1
        txtDocReference.Text = ""
        txtRemarks.Text = ""
        lblTotalQty.Text = "0"
        txtNoofBox.Text = "0"
        lblStatus.Text = ""
        txtItemSerialNo.Text = ""

        Dim dsUDF As New DataTable
        dsUDF = CustomFields(g_TableName)

        ' Custom fields are cleared by validationType alone, whatever their dataType: text boxes
        ' are emptied and dropdowns return to their first item.
        For Each dr In dsUDF.Rows
            Select Case dr("validationType")
                Case "N"
                    Dim txtValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtValue.Text = ""
                Case "V"
                    Dim cboValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboValue.SelectedIndex = 0

            End Select
        Next

    End Sub


    ''' <summary>
    ''' Sets Enabled to mEnable on the editable header controls and on every custom field control.
    ''' The transaction number, serial number, total quantity and status labels are left unchanged.
    ''' </summary>
    Sub EnableFields(mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboType.Enabled = mEnable
        cboFromWarehouse.Enabled = mEnable
        txtDocReference.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtNoofBox.Enabled = mEnable

        Dim dsUDF As New DataTable
        dsUDF = CustomFields(g_TableName)

        For Each dr In dsUDF.Rows
            Select Case dr("validationType")
                Case "N"
                    Dim txtValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtValue.Enabled = mEnable
                Case "V"
                    Dim cboValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboValue.Enabled = mEnable

            End Select
        Next

    End Sub

End Class
