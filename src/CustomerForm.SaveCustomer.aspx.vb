Imports System.Web.UI.WebControls
Imports System.Data

Partial Public Class CustomerForm
    Inherits System.Web.UI.Page


    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click


        ' ValidateFields highlights empty or invalid mandatory fields, and it rejects a code that
        ' already exists while the code box is enabled. It also checks that both limit boxes are
        ' numeric, which the CDbl calls below rely on. When it fails, nothing has been queried or
        ' saved yet.
        If ValidateFields() = False Then Exit Sub
        Dim strSQL As String = ""
        Dim cls As New BasePage
        ' One command collects the parameters of both branches and of the shared block after them.
        ' Its SQL text is only assigned just before it runs.
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand


        ' An empty session code means an insert. btnAddNew_Click clears it, and a successful save
        ' below sets it to the saved code, so the next save of the same record takes the update
        ' branch.
        If Session("code") = "" Then 'New Entry

            Dim strUDFFields As String = ""
            Dim strUDFValues As String = ""
            Dim dt As New DataTable
            ' CustomFields returns the active custom fields for g_TableName. These are the same
            ' rows CreateHeaderUDF used to build the controls in pnlUDF, so every aliasID here has
            ' a matching control.
            dt = CustomFields(g_TableName)

            ' Each custom field adds its column name to strUDFFields and its value, a placeholder,
            ' a number or null, to strUDFValues. Both lists end with a trailing comma, so the
            ' fixed columns that follow in the statement join them.
            For Each dr In dt.Rows

                If Trim(strUDFFields) = "" Then
                    ' Both branches give the same result: the name is appended with a comma. For
                    ' aliasIDs Color and Qty, the list becomes "U_Color,U_Qty,".
                    strUDFFields = "U_" & dr("aliasID") & ","
                Else
                    strUDFFields = strUDFFields & "U_" & dr("aliasID") & ","
                End If


                'get default sales person
                If cboSalesPerson.SelectedIndex = 0 Then
                    ShowPopupMessage("Please choose a default sales person.", "Invalid entry", PopupMessageType.Message)
                    Exit Sub
                End If


                ' The data type decides how the value reaches the database. Alphanumeric values
                ' and filled dates are bound as parameters. Numbers are converted with CDbl and
                ' written into the statement text as quoted literals.
                Select Case dr("dataType")
                    Case "A"
                        Select Case dr("validationType")
                            Case "N"
                                ' The ID "txtU_" plus aliasID must match the one CreateHeaderUDF
                                ' gave the text box during Init. If it doesn't, TryCast returns
                                ' Nothing.
                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "@U_" & dr("aliasID") & ","
                                Else
                                    strUDFValues = strUDFValues & "@U_" & dr("aliasID") & ","
                                End If
                                ' The parameter name matches the "@U_" placeholder appended to
                                ' strUDFValues just above.
                                cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtbox.Text))
                            Case "V"
                                ' For a list-validated field, the stored value is the selected
                                ' item's value, which is fldvalue from UDF1, not its displayed
                                ' description.
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "@U_" & dr("aliasID") & ","
                                Else
                                    strUDFValues = strUDFValues & "@U_" & dr("aliasID") & ","
                                End If
                                cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(cbo.SelectedValue))
                        End Select
                    Case "N"
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                ' For example, "3.50" passes IsNumeric, and CDbl turns it into
                                ' 3.5. The appended text is then "'3.5',".
                                If IsNumeric(txtbox.Text) Then
                                    If Trim(strUDFValues) = "" Then
                                        strUDFValues = "'" & CDbl(txtbox.Text) & "',"
                                    Else
                                        strUDFValues = strUDFValues & "'" & CDbl(txtbox.Text) & "',"
                                    End If
                                Else
                                    ' Leaving here abandons the save before any statement runs.
                                    ' Apostrophes are removed from the field description shown in
                                    ' the message.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry", PopupMessageType.Message)
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If IsNumeric(cbo.SelectedValue) Then
                                    If Trim(strUDFValues) = "" Then
                                        strUDFValues = "'" & CDbl(cbo.SelectedValue) & "', "
                                    Else
                                        strUDFValues = strUDFValues & "'" & CDbl(cbo.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry", PopupMessageType.Message)
                                    Exit Sub
                                End If
                        End Select
                    ' A date field may be a date or a time input, depending on structureType in
                    ' CreateHeaderUDF. Either way, its text is bound as a string parameter.
                    Case "D"
                        Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                        ' A blank date is written as the literal null, so the column is stored as
                        ' NULL rather than as an empty string.
                        If txtbox.Text.Trim = "" Then
                            strUDFValues += " null,"
                        Else
                            strUDFValues = strUDFValues & "@U_" & dr("aliasID") & ","
                            cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtbox.Text))
                        End If
                End Select
            Next


            ' Columns and values pair up by position. strUDFFields sits just before wtcode, and
            ' strUDFValues sits just before @wtcode, so each custom column lines up with its
            ' value. For example, Color and Qty give "U_Color,U_Qty," and "@U_Color,'3',". The
            ' fixed values set isActive to '1' and dtAdded to now(). The four U_Disc columns get
            ' 0, and the four U_Discbase columns and u_cost_center get ''.
            strSQL = "Insert Into Customer ( code,  customername,  lastname,  firstname,  middlename,  address," & _
            "  mobileNo,  email,  tinNo,  paymentTerms,  creditLimit,  commitmentLimit,  listnum,  fathercard, " & _
            " VatStatus,  ECVatGroup,  WTLiable,  currencyCode,  slpCode,  territory,  isActive,  dtAdded, " & _
            " U_BPGroup, U_ContactPerson, U_ShipToAddress, U_BillToAddress, phone1, phone2, " & _
            " addedByUser,  BPGroup1,  BPGroup2,  BPGroup3,  BPGroup4,  BPGroup5,  BPGroup6,  BPGroup7,  BPGroup8,  U_Disc1, " & _
            " U_Disc2,  U_Disc3,  U_Disc4,  U_Discbase1,  U_Discbase2,  U_Discbase3,  U_Discbase4,  u_cost_center,  " & _
            " U_ctype,  AreaCode,  RegionCode,  ProvinceCode,  CityCode,  barangay,  street,  zipCode,  bankCode,  bankName, " & _
            " GLAcnt,  branch, " & strUDFFields & " wtcode,  isMotherBP  " & _
            ") Values (  @code,  " & _
            "@customername,  " & _
            "@lastname,  " & _
            "@firstname,  " & _
            "@middlename,  " & _
            "@address,  " & _
            "@mobileNo,  " & _
            "@email,  " & _
            "@tinNo,  " & _
            "@paymentTerms,  " & _
            "'" & CDbl(txtCreditLimit.Text) & "',  " & _
            "'" & CDbl(txtCommitment.Text) & "',  " & _
            "@listnum,  " & _
            "@fathercard,  " & _
            "@VatStatus,  " & _
            "@ECVatGroup,  " & _
            "'" & IIf(chkSubjectToWithHoldingTax.Checked = True, "1", "0") & "', " & _
            " @currencyCode, " & _
            " @slpCode, " & _
            " @territory, " & _
            " '1', " & _
            " now(), " & _
            " @BPGroup, " & _
            " @ContactPerson, " & _
            " @ShipToAddress, " & _
            " @BillToAddress, " & _
            " @phone1, " & _
            " @phone2, " & _
            " @usercd," & _
            " @BPGroup1, " & _
            " @BPGroup2, " & _
            " @BPGroup3, " & _
            " @BPGroup4, " & _
            " @BPGroup5, " & _
            " @BPGroup6, " & _
            " @BPGroup7, " & _
            " @BPGroup8, " & _
            " 0," & _
            " 0," & _
            " 0," & _
            " 0," & _
            " ''," & _
            " ''," & _
            " ''," & _
            " ''," & _
            " ''," & _
            " @ctype," & _
            " @AreaCode, " & _
            " @RegionCode , " & _
            " @ProvinceCode , " & _
            " @CityCode , " & _
            " @barangay , " & _
            " @street , " & _
            " @zipCode , " & _
            " @bankCode, " & _
            " @bankName, " & _
            " @GLAcnt, " & _
            " @branch, " & _
            strUDFValues & _
            " @wtcode, " & _
            " @isMotherBP " & _
            " ) "
            ' On insert, the names are stored trimmed and uppercased. The update branch further
            ' down stores them trimmed but in the case they were typed.
            cmd.Parameters.AddWithValue("@customername", Trim(txtName.Text.ToUpper))
            cmd.Parameters.AddWithValue("@lastname", Trim(txtLastName.Text.ToUpper))
            cmd.Parameters.AddWithValue("@firstname", Trim(txtFirstName.Text.ToUpper))
            cmd.Parameters.AddWithValue("@middlename", Trim(txtMiddleName.Text.ToUpper))


        Else  'UPDATING EXISTING RECORD
            ' The update branch folds each custom field into a single "U_alias = value," list
            ' inside the SET clause, so no separate values list is needed.
            Dim strUDFFields As String = ""
            Dim dt As New DataTable
            dt = CustomFields(g_TableName)

            For Each dr In dt.Rows

                Select Case dr("dataType")
                    Case "A"
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                If Trim(strUDFFields) = "" Then
                                    strUDFFields = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                Else
                                    strUDFFields = strUDFFields & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                End If
                                ' As on insert, the placeholder in the SET pair and the parameter
                                ' added here share the "@U_" plus aliasID name.
                                cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtbox.Text))
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(strUDFFields) = "" Then
                                    strUDFFields = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                Else
                                    strUDFFields = strUDFFields & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                End If
                                cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(cbo.SelectedValue))
                        End Select
                    Case "N"
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                If IsNumeric(txtbox.Text) Then
                                    If Trim(strUDFFields) = "" Then
                                        ' For a Qty box holding "12", this appends "U_Qty =
                                        ' '12',".
                                        strUDFFields = "U_" & dr("aliasID") & " = '" & CDbl(txtbox.Text) & "',"
                                    Else
                                        strUDFFields = strUDFFields & "U_" & dr("aliasID") & " = '" & CDbl(txtbox.Text) & "',"
                                    End If
                                Else
                                    ' As on insert, an invalid number stops the save before the
                                    ' command runs, and the custom parameters already added are
                                    ' discarded with the command.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry", PopupMessageType.Message)
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If IsNumeric(cbo.SelectedValue) Then
                                    If Trim(strUDFFields) = "" Then
                                        strUDFFields = "U_" & dr("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                    Else
                                        strUDFFields = strUDFFields & "U_" & dr("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry", PopupMessageType.Message)
                                    Exit Sub
                                End If
                        End Select
                    Case "D"
                        Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                        If txtbox.Text.Trim = "" Then
                            ' A blank date clears the column to NULL instead of keeping the old
                            ' value.
                            strUDFFields += "U_" & dr("aliasID") & " = null,"
                        Else
                            strUDFFields += "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                            cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtbox.Text))
                        End If
                End Select
            Next


            ' strUDFFields is placed between U_ctype and AreaCode, and its trailing comma joins
            ' the next assignment. The WHERE clause matches @code, which is bound from txtCode
            ' below, so the row updated is the one whose code is in the text box.
            strSQL = "Update Customer set   " & _
                " customername= @customername,   " & _
               " lastname = @lastname,   " & _
               " firstname = @firstname,   " & _
               " middlename = @middlename,   " & _
               " address = @address,   " & _
               " mobileNo = @mobileNo,   " & _
               " email = @email,   " & _
               " tinNo = @tinNo,   " & _
               " paymentTerms = @paymentTerms,   " & _
               " creditLimit = '" & CDbl(txtCreditLimit.Text) & "',   " & _
               " commitmentLimit = '" & CDbl(txtCommitment.Text) & "',   " & _
               " listnum = @listnum,   " & _
               " fathercard = @fathercard,   " & _
               " VatStatus = @VatStatus,   " & _
               " ECVatGroup = @ECVatGroup,   " & _
               " WTLiable = '" & IIf(chkSubjectToWithHoldingTax.Checked = True, "1", "0") & "', " & _
               "   currencyCode = @currencyCode, " & _
               "   slpCode = @slpCode, " & _
               "   territory = @territory, " & _
               "   dtlastModified = now(), " & _
               "   lastModifiedByUser = @usercd," & _
               "   U_BPGroup = @BPGroup," & _
               "   U_ContactPerson  = @ContactPerson," & _
               "   U_ShipToAddress = @ShipToAddress," & _
               "   U_BillToAddress = @BillToAddress," & _
               "   phone1 = @phone1," & _
               "   phone2 = @phone2," & _
               "   U_ctype = @ctype," & _
               strUDFFields & _
               " AreaCode      = @AreaCode, " & _
               " RegionCode    = @RegionCode, " & _
               " ProvinceCode  = @ProvinceCode, " & _
               " CityCode      = @CityCode, " & _
               " barangay      = @barangay, " & _
               " street        = @street, " & _
               " zipCode       = @zipCode, " & _
                " bankCode = @bankCode, " & _
               " bankName = @bankName, " & _
               " GLAcnt   = @GLAcnt, " & _
               " branch   = @branch, " & _
               "   wtcode = @wtcode, " & _
               " BPGroup1 = @BPGroup1, " & _
               " BPGroup2 = @BPGroup2, " & _
               " BPGroup3 = @BPGroup3, " & _
               " BPGroup4 = @BPGroup4, " & _
               " BPGroup5 = @BPGroup5, " & _
               " BPGroup6 = @BPGroup6, " & _
               " BPGroup7 = @BPGroup7, " & _
               " BPGroup8 = @BPGroup8, " & _
               " isMotherBP = @isMotherBP " & _
               "Where code= @code"
            ' Unlike the insert, these names are not uppercased here. ValidateFields uppercases
            ' them only when it builds a missing full name.
            cmd.Parameters.AddWithValue("@customername", Trim(txtName.Text))
            cmd.Parameters.AddWithValue("@lastname", Trim(txtLastName.Text))
            cmd.Parameters.AddWithValue("@firstname", Trim(txtFirstName.Text))
            cmd.Parameters.AddWithValue("@middlename", Trim(txtMiddleName.Text))


        End If

        ' These parameters serve both statements. They are named, so adding them after the SQL
        ' text was built is fine. They only have to be present before ExecuteNonQuery.
        With cmd.Parameters
            .AddWithValue("@code", Trim(txtCode.Text))
            .AddWithValue("@address", Trim(txtAddress.Text))
            .AddWithValue("@mobileNo", Trim(txtMobileNo.Text))
            .AddWithValue("@email", Trim(txtEmail.Text))
            .AddWithValue("@tinNo", Trim(txtTinNo.Text))
            .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
            .AddWithValue("@listnum", cboPriceList.SelectedValue)
            ' fathercard takes the code in lblCustomerCode. OnSelectedCustomerIndexChanged fills
            ' it when a search row is chosen while no BPGroup flag is set.
            .AddWithValue("@fathercard", Trim(lblCustomerCode.Text))
            .AddWithValue("@VatStatus", cboTaxStatus.SelectedValue)
            .AddWithValue("@ECVatGroup", cboTaxGroupCode.SelectedValue)
            .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
            .AddWithValue("@slpCode", cboSalesPerson.SelectedValue)
            .AddWithValue("@territory", cboTerritory.SelectedValue)
            .AddWithValue("@BPGroup", cboBPGroup.SelectedValue)
            .AddWithValue("@ContactPerson", cboContactPerson.SelectedValue)
            .AddWithValue("@ShipToAddress", cboShipTo.SelectedValue)
            .AddWithValue("@BillToAddress", cboBillTo.SelectedValue)
            .AddWithValue("@phone1", txtTelNo.Text)
            .AddWithValue("@phone2", txtTelNo2.Text)
            .AddWithValue("@usercd", Session("usercd"))
            ' A checked group box stores its text, which OnSelectedCustomerIndexChanged sets to
            ' the partner name chosen in the search. An unchecked box stores an empty string.
            .AddWithValue("@BPGroup1", IIf(chkBPGroup1.Checked, chkBPGroup1.Text, ""))
            .AddWithValue("@BPGroup2", IIf(chkBPGroup2.Checked, chkBPGroup2.Text, ""))
            .AddWithValue("@BPGroup3", IIf(chkBPGroup3.Checked, chkBPGroup3.Text, ""))
            .AddWithValue("@BPGroup4", IIf(chkBPGroup4.Checked, chkBPGroup4.Text, ""))
            .AddWithValue("@BPGroup5", IIf(chkBPGroup5.Checked, chkBPGroup5.Text, ""))
            .AddWithValue("@BPGroup6", IIf(chkBPGroup6.Checked, chkBPGroup6.Text, ""))
            .AddWithValue("@BPGroup7", IIf(chkBPGroup7.Checked, chkBPGroup7.Text, ""))
            .AddWithValue("@BPGroup8", IIf(chkBPGroup8.Checked, chkBPGroup8.Text, ""))
            .AddWithValue("@ctype", cboCType.SelectedValue)
            .AddWithValue("@AreaCode", txtAreaCode.Text)
            ' The region and province codes come from the labels that PopulateRegionProvince fills
            ' after a city is picked. The city code is the text of cboCity.
            .AddWithValue("@RegionCode", lblRegion.Text)
            .AddWithValue("@ProvinceCode", lblProvince.Text)
            .AddWithValue("@CityCode", cboCity.Text)
            .AddWithValue("@barangay", txtbarangay.Text)
            .AddWithValue("@street", txtSreet.Text)
            ' ZipCode stores the zipid value of the selected list item, not the text shown.
            .AddWithValue("@zipCode", cboZipcode.SelectedValue)
            .AddWithValue("@bankCode", txtbankcode.Text)
            .AddWithValue("@bankName", txtbankname.Text)
            .AddWithValue("@GLAcnt", txtGLCash.Text)
            .AddWithValue("@branch", txtbranch.Text)
            .AddWithValue("@wtcode", cboWTax.SelectedValue)
            .AddWithValue("@isMotherBP", cboMotherBP.SelectedValue)
        End With
        ' The Using block closes the connection when it is left, whether the statement succeeds or
        ' throws.
        Using conn As MySql.Data.MySqlClient.MySqlConnection = cls.GetConnection(Session("dbName"))
            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = strSQL
            ' This runs either the insert or the update, with whichever SQL text the branch above
            ' built.
            cmd.ExecuteNonQuery()
        End Using

        Try


            ' The same message is shown after both an insert and an update.
            ShowPopupMessage("Record Successfully Updated!", "Saved!", PopupMessageType.Message)

            EnableFields(False)
            ShowAddressLinks(False)
            ' Storing the code switches the form into edit mode for this record. A later save then
            ' updates it, and the contact, address and delete actions act on it.
            Session("code") = txtCode.Text
            ViewData()
            ' The buttons return to view mode: Edit, Delete and Add New show, and Save hides until
            ' Edit or Add New is pressed again.
            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True

        Catch ex As Exception
            ' Apostrophes are removed from the exception text before it is shown, as the other
            ' messages do with field descriptions.
            ShowPopupMessage("Error:" + Replace(ex.Message, "'", ""), "Error!", PopupMessageType.Message)

        End Try

    End Sub


End Class
