' Loads a saved return document from MySQL into the page's header controls, recalculates payment
' totals, and clears or locks those controls, including the user-defined fields. ViewData,
' ClearFields and EnableFields each read the custom field definitions from
' CustomFields(g_TableName). They find each field's control inside pnlUDF by the prefix "txtU_" or
' "cboU_" plus its aliasID, so those controls must already exist when these methods run.
' Show_Hide_ChildGrid expands or collapses a row's nested grid and records the open row in
' Session. ViewData chooses between a draft-number lookup and a transaction-number lookup from
' Session("stat").
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Toggles a row's nested raw-material panel, with the button's CommandArgument holding the
    ''' current state ("Show" means collapsed). The sender must be an ImageButton inside a
    ''' GridViewRow, because neither TryCast result is checked before use.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"
            ' The row's key comes from gvList.DataKeys at the same RowIndex, so gvList must define
            ' DataKeyNames.
            Dim bomID As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvChild As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            ' Records the expanded row's key and index in Session; collapsing sets both to empty
            ' strings instead of removing them.
            Session("shownBomID") = bomID
            Session("shownRowIndex") = row.RowIndex

            ' Fills the nested grid for this row's key only after the panel has been made visible.
            DisplayChild(row, bomID)
        Else
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
            Session("shownBomID") = ""
            Session("shownRowIndex") = ""
        End If
    End Sub

    ''' <summary>
    ''' True only when the trimmed class is exactly "FG" and the id is positive; for example (" FG
    ''' ", 7) gives True, while ("FG", 0) and ("RM", 7) give False. And evaluates both sides.
    ''' </summary>
    Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Normalises each amount box to two-decimal text, replacing anything non-numeric with "0.00",
    ''' then sets the due amount to before-discount plus freight plus tax minus discount. For
    ''' example, 1000, discount 50, freight 20 and tax 120 give 1,090.00.
    ''' </summary>
    Sub ComputeTotalPaymentDue()
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If
        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If
        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If
        If IsNumeric(txtTax.Text) Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)
        Else
            txtTax.Text = "0.00"
        End If
        ' This must follow the normalisation above, because CDbl would throw on blank or
        ' non-numeric text. FormatNumber's group separators, as in "1,000.00", are read back by
        ' CDbl under the same culture.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)
    End Sub

    ''' <summary>
    ''' Reads one return header matching txtTransNo and copies its columns into the page controls
    ''' and the user-defined field controls.
    ''' </summary>
    Sub ViewData()
        Dim x As New BasePage
        Dim DT As New DataTable
        Dim sSQLCommand As String = ""
        Dim SQL As String = ""
        Dim DT2 As New DataTable

        ' Builds one select fragment per custom field, such as "ifnull(U_Color,'') as U_Color,"
        ' for aliasID Color. The trailing comma works because salesPerson follows in the query,
        ' and with no custom fields the fragment stays empty.
        DT2 = CustomFields(g_TableName)
        For Each Row In DT2.Rows
            If Trim(SQL) = "" Then
                SQL = "ifnull(U_" & Row.Item("aliasID") & ",'') as U_" & Row.Item("aliasID") & ","
            Else
                SQL = SQL & "ifnull(U_" & Row.Item("aliasID") & ",'') as U_" & Row.Item("aliasID") & ","
            End If
        Next

        ' A "DRAFT" status looks up the row by draftNo, and any other value looks it up by
        ' transno. Both queries return the same columns and turn approvalStat codes 1 to 4 into
        ' text, with any other code or null becoming ''.
        Select Case UCase(Session("stat"))
            Case "DRAFT"
                sSQLCommand = "select " & _
                        "   transno, " & _
                        "   brcode, " & _
                        "   status, " & _
                        "   transDate, " & _
                        "   remarks, " & _
                        "   deliveryDate, " & _
                        "   documentDate, " & _
                        "   customercode, " & _
                        "   ifnull(v.customerName,'') as supplier, " & _
                        "   p.paymentTerms, " & _
                        "   customerRefNo, " & _
                        "   totalBeforeDiscount, " & _
                        "   discount, " & _
                        "   freight, " & _
                        "   tax, " & _
                        SQL & _
                        "   salesPerson, " & _
                        "   totalPaymentDue, " & _
                        "   p.addedByuser, " & _
                        "   p.dtAdded, " & _
                        "   ifNUll((Case p.approvalStat " & _
                        "           when 1 then 'Pending' " & _
                        "           when 2 then 'Approved' " & _
                        "           when 3 then 'Rejected'" & _
                        " when 4 then 'For Edit' " & _
                        "           Else '' " & _
                        "           End),'') as approvalStat, " & _
                        " returnType" & _
                        " From returnh p" & _
                        " Left Join customer V on p.customercode = V.code" & _
                        " Where p.draftNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
            ' Covers every status other than DRAFT, including a blank one.
            Case Else
                sSQLCommand = "select " & _
                        "   transno, " & _
                        "   brcode, " & _
                        "   status, " & _
                        "   transDate, " & _
                        "   remarks, " & _
                        "   deliveryDate, " & _
                        "   documentDate, " & _
                        "   customercode, " & _
                        "   ifnull(v.customerName,'') as supplier, " & _
                        "   p.paymentTerms, " & _
                        "   customerRefNo, " & _
                        "   totalBeforeDiscount, " & _
                        "   discount, " & _
                        "   freight, " & _
                        "   tax, " & _
                        SQL & _
                        "   salesPerson, " & _
                        "   totalPaymentDue, " & _
                        "   p.addedByuser, " & _
                        "   p.dtAdded, " & _
                        "   ifNUll((Case p.approvalStat " & _
                        "           when 1 then 'Pending' " & _
                        "           when 2 then 'Approved' " & _
                        "           when 3 then 'Rejected'" & _
                        " when 4 then 'For Edit' " & _
                        "           Else '' " & _
                        "           End),'') as approvalStat, " & _
                        " returnType" & _
                        " From returnh p" & _
                        " Left Join customer V on p.customercode = V.code" & _
                        " Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End Select
        ' Runs against the database named in Session("dbName"), with the entered number escaped
        ' through MySqlHelper.EscapeString.
        DT = x.GetSQLQuery(sSQLCommand, Session("dbName"))
        ' Only the first row is used because of the Exit For below, and an empty result leaves
        ' every control unchanged.
        For Each Row In DT.Rows
            lblStatus.Text = Row.Item("status")
            ' transDate, deliveryDate and documentDate are passed straight to CDate, so they are
            ' expected to hold date values.
            txtTransDate.Text = Format(CDate(Row.Item("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' Builds the audit popover text with single quotes removed from the user name and an
            ' HTML line break. The date part is left blank when dtAdded is not a date.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(Row.Item("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(Row.Item("dtAdded")), Format(CDate(Row.Item("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = Row.Item("remarks")
            txtDeliveryDate.Text = Format(CDate(Row.Item("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(Row.Item("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = Row.Item("customercode")
            txtCustomerName.Text = Row.Item("supplier")
            ' Setting SelectedValue requires the value to match a list item once the list holds
            ' items; the same applies to the sales person and return type lists below.
            cboPaymentTerms.SelectedValue = Row.Item("paymentTerms")
            txtCustomerRefNo.Text = Row.Item("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(Row.Item("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(Row.Item("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(Row.Item("freight")), 2)
            ' Tax is assigned as stored, while the other amounts are formatted to two decimals.
            txtTax.Text = Row.Item("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(Row.Item("totalPaymentDue")), 2)
            cbosalesPerson.SelectedValue = Row.Item("salesPerson")
            lblApprovalStatus.Text = Row.Item("approvalStat")
            lblAddedByUser.Text = Row.Item("addedByuser")
            cboReturnType.SelectedValue = Row.Item("returnType")
            For Each Row2 In DT2.Rows
                If Trim(SQL) = "" Then
                    SQL = "ifnull(U_" & Row2.Item("aliasID") & ",'') as U_" & Row2.Item("aliasID") & ","
                Else
                    SQL = SQL & "ifnull(U_" & Row2.Item("aliasID") & ",'') as U_" & Row2.Item("aliasID") & ","
                End If
                ' dataType "A" copies the column text as it is, while "N" goes through
                ' DisplayPrice. Within each, validationType "N" targets a TextBox and "V" a
                ' DropDownList, and other combinations are skipped.
                If Row2.Item("dataType") = "A" Then
                    Select Case Row2.Item("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row2.Item("aliasID")), TextBox)
                            txt.Text = Row.Item("U_" & Row2.Item("aliasID"))
                        Case "V"
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row2.Item("aliasID")), DropDownList)
                            cbo.SelectedValue = Row.Item("U_" & Row2.Item("aliasID"))
                    End Select
                ElseIf Row2.Item("dataType") = "N" Then
                    Select Case Row2.Item("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row2.Item("aliasID")), TextBox)
                            ' An empty numeric field stays blank instead of becoming zero;
                            ' otherwise, for example, "12.5" is shown as DisplayPrice(12.5).
                            txt.Text = If(Trim(Convert.ToString(Row.Item("U_" & Row2.Item("aliasID")))) = "", "", DisplayPrice(CDbl(Row.Item("U_" & Row2.Item("aliasID")))))
                        Case "V"
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row2.Item("aliasID")), DropDownList)
                            cbo.SelectedValue = Row.Item("U_" & Row2.Item("aliasID"))
                    End Select
                End If
            Next
            ' Stops after the first header row.
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Resets the header for a new entry. Amounts become "0", which ComputeTotalPaymentDue later
    ''' rewrites as "0.00". Warehouse returns to its first item, while payment terms and sales
    ''' person get no selection.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        cboWarehouse.SelectedIndex = 0
        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        cboPaymentTerms.SelectedIndex = -1
        txtCustomerRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        cbosalesPerson.SelectedIndex = -1
        txtRemarks.Text = ""

        'User Defined Fields
        Dim DT As New DataTable
        ' The reset depends only on validationType, whatever the dataType. Dropdowns go back to
        ' index 0, so each needs at least one item.
        DT = CustomFields(g_TableName)
        For Each Row In DT.Rows
            Select Case Row.Item("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row.Item("aliasID")), TextBox)
                    txt.Text = ""
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row.Item("aliasID")), DropDownList)
                    cbo.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Switches editable header fields and every user-defined field on or off together. The
    ''' transaction number, customer boxes and the two computed totals are not touched.
    ''' </summary>
    Sub EnableFields(mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        cbosalesPerson.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboReturnType.Enabled = mEnable
        'User Defined Fields
        Dim DT As New DataTable
        ' The custom field definitions are read again so that the same aliasID-based control names
        ' match those used by ViewData and ClearFields.
        DT = CustomFields(g_TableName)
        For Each Row In DT.Rows
            Select Case Row.Item("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row.Item("aliasID")), TextBox)
                    txt.Enabled = mEnable
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row.Item("aliasID")), DropDownList)
                    cbo.Enabled = mEnable
            End Select
        Next
    End Sub
End Class
