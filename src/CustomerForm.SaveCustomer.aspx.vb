Imports System.Web.UI.WebControls
Imports System.Data

Partial Public Class CustomerForm
    Inherits System.Web.UI.Page


    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click


        If ValidateFields() = False Then Exit Sub
        Dim strSQL As String = ""
        Dim cls As New BasePage


        If Session("code") = "" Then 'New Entry

            Dim strUDFFields As String = ""
            Dim strUDFValues As String = ""
            Dim dt As New DataTable
            dt = CustomFields(g_TableName)

            For Each dr In dt.Rows

                If Trim(strUDFFields) = "" Then
                    strUDFFields = "U_" & dr("aliasID") & ","
                Else
                    strUDFFields = strUDFFields & "U_" & dr("aliasID") & ","
                End If


                'get default sales person
                If cboSalesPerson.SelectedIndex = 0 Then
                    ShowPopupMessage("Please choose a default sales person.", "Invalid entry", PopupMessageType.Message)
                    Exit Sub
                End If


                Select Case dr("dataType")
                    Case "A"
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "'" & Trim(Replace(txtbox.Text, "'", "''")) & "',"
                                Else
                                    strUDFValues = strUDFValues & "'" & Trim(Replace(txtbox.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                Else
                                    strUDFValues = strUDFValues & "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    Case "N"
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                If IsNumeric(txtbox.Text) Then
                                    If Trim(strUDFValues) = "" Then
                                        strUDFValues = "'" & CDbl(txtbox.Text) & "',"
                                    Else
                                        strUDFValues = strUDFValues & "'" & CDbl(txtbox.Text) & "',"
                                    End If
                                Else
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
                    Case "D"
                        Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                        If txtbox.Text.Trim = "" Then
                            strUDFValues += " null,"
                        Else
                            strUDFValues = strUDFValues & "'" & Trim(Replace(txtbox.Text, "'", "''")) & "',"
                        End If
                End Select
            Next


            strSQL = "Insert Into Customer ( code,  customername,  lastname,  firstname,  middlename,  address," & _
            "  mobileNo,  email,  tinNo,  paymentTerms,  creditLimit,  commitmentLimit,  listnum,  fathercard, " & _
            " VatStatus,  ECVatGroup,  WTLiable,  currencyCode,  slpCode,  territory,  isActive,  dtAdded, " & _
            " U_BPGroup, U_ContactPerson, U_ShipToAddress, U_BillToAddress, phone1, phone2, " & _
            " addedByUser,  BPGroup1,  BPGroup2,  BPGroup3,  BPGroup4,  BPGroup5,  BPGroup6,  BPGroup7,  BPGroup8,  U_Disc1, " & _
            " U_Disc2,  U_Disc3,  U_Disc4,  U_Discbase1,  U_Discbase2,  U_Discbase3,  U_Discbase4,  u_cost_center,  " & _
            " U_ctype,  AreaCode,  RegionCode,  ProvinceCode,  CityCode,  barangay,  street,  zipCode,  bankCode,  bankName, " & _
            " GLAcnt,  branch, " & strUDFFields & " wtcode,  isMotherBP  " & _
            ") Values (  '" & Trim(Replace(txtCode.Text, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtName.Text.ToUpper, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtLastName.Text.ToUpper, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtFirstName.Text.ToUpper, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtMiddleName.Text.ToUpper, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtAddress.Text, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtMobileNo.Text, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtEmail.Text, "'", "''")) & "',  " & _
            "'" & Trim(Replace(txtTinNo.Text, "'", "''")) & "',  " & _
            "'" & cboPaymentTerms.SelectedValue & "',  " & _
            "'" & CDbl(txtCreditLimit.Text) & "',  " & _
            "'" & CDbl(txtCommitment.Text) & "',  " & _
            "'" & cboPriceList.SelectedValue & "',  " & _
            "'" & Trim(Replace(lblCustomerCode.Text, "'", "''")) & "',  " & _
            "'" & cboTaxStatus.SelectedValue & "',  " & _
            "'" & cboTaxGroupCode.SelectedValue & "',  " & _
            "'" & IIf(chkSubjectToWithHoldingTax.Checked = True, "1", "0") & "', " & _
            " '" & cboCurrency.SelectedValue & "', " & _
            " '" & cboSalesPerson.SelectedValue & "', " & _
            " '" & cboTerritory.SelectedValue & "', " & _
            " '1', " & _
            " now(), " & _
            " '" & cboBPGroup.SelectedValue & "', " & _
            " '" & cboContactPerson.SelectedValue & "', " & _
            " '" & cboShipTo.SelectedValue & "', " & _
            " '" & cboBillTo.SelectedValue & "', " & _
            " '" & Replace(txtTelNo.Text, "'", "''") & "', " & _
            " '" & Replace(txtTelNo2.Text, "'", "''") & "', " & _
            " '" & Session("usercd") & "'," & _
            " '" & IIf(chkBPGroup1.Checked, chkBPGroup1.Text, "") & "', " & _
            " '" & IIf(chkBPGroup2.Checked, chkBPGroup2.Text, "") & "', " & _
            " '" & IIf(chkBPGroup3.Checked, chkBPGroup3.Text, "") & "', " & _
            " '" & IIf(chkBPGroup4.Checked, chkBPGroup4.Text, "") & "', " & _
            " '" & IIf(chkBPGroup5.Checked, chkBPGroup5.Text, "") & "', " & _
            " '" & IIf(chkBPGroup6.Checked, chkBPGroup6.Text, "") & "', " & _
            " '" & IIf(chkBPGroup7.Checked, chkBPGroup7.Text, "") & "', " & _
            " '" & IIf(chkBPGroup8.Checked, chkBPGroup8.Text, "") & "', " & _
            " 0," & _
            " 0," & _
            " 0," & _
            " 0," & _
            " ''," & _
            " ''," & _
            " ''," & _
            " ''," & _
            " ''," & _
            " '" & cboCType.SelectedValue & "'," & _
            " '" & Replace(txtAreaCode.Text, "'", "''") & "', " & _
            " '" & lblRegion.Text & "' , " & _
            " '" & lblProvince.Text & "' , " & _
            " '" & cboCity.Text & "' , " & _
            " '" & Replace(txtbarangay.Text, "'", "''") & "' , " & _
            " '" & Replace(txtSreet.Text, "'", "''") & "' , " & _
            " '" & cboZipcode.SelectedValue & "' , " & _
            " '" & Replace(txtbankcode.Text, "'", "''") & "', " & _
            " '" & Replace(txtbankname.Text, "'", "''") & "', " & _
            " '" & Replace(txtGLCash.Text, "'", "''") & "', " & _
            " '" & Replace(txtbranch.Text, "'", "''") & "', " & _
            strUDFValues & _
            " '" & cboWTax.SelectedValue & "', " & _
            " " & cboMotherBP.SelectedValue & " " & _
            " ) "


        Else  'UPDATING EXISTING RECORD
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
                                    strUDFFields = "U_" & dr("aliasID") & " = '" & Trim(Replace(txtbox.Text, "'", "''")) & "',"
                                Else
                                    strUDFFields = strUDFFields & "U_" & dr("aliasID") & " = '" & Trim(Replace(txtbox.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(strUDFFields) = "" Then
                                    strUDFFields = "U_" & dr("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                Else
                                    strUDFFields = strUDFFields & "U_" & dr("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    Case "N"
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                If IsNumeric(txtbox.Text) Then
                                    If Trim(strUDFFields) = "" Then
                                        strUDFFields = "U_" & dr("aliasID") & " = '" & CDbl(txtbox.Text) & "',"
                                    Else
                                        strUDFFields = strUDFFields & "U_" & dr("aliasID") & " = '" & CDbl(txtbox.Text) & "',"
                                    End If
                                Else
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
                            strUDFFields += "U_" & dr("aliasID") & " = null,"
                        Else
                            strUDFFields += "U_" & dr("aliasID") & " = '" & Trim(Replace(txtbox.Text, "'", "''")) & "',"
                        End If
                End Select
            Next


            strSQL = "Update Customer set   " & _
                " customername= '" + Trim(Replace(txtName.Text, "'", "''")) + "',   " & _
               " lastname = '" & Trim(Replace(txtLastName.Text, "'", "''")) & "',   " & _
               " firstname = '" & Trim(Replace(txtFirstName.Text, "'", "''")) & "',   " & _
               " middlename = '" & Trim(Replace(txtMiddleName.Text, "'", "''")) & "',   " & _
               " address = '" & Trim(Replace(txtAddress.Text, "'", "''")) & "',   " & _
               " mobileNo = '" & Trim(Replace(txtMobileNo.Text, "'", "''")) & "',   " & _
               " email = '" & Trim(Replace(txtEmail.Text, "'", "''")) & "',   " & _
               " tinNo = '" & Trim(Replace(txtTinNo.Text, "'", "''")) & "',   " & _
               " paymentTerms = '" & cboPaymentTerms.SelectedValue & "',   " & _
               " creditLimit = '" & CDbl(txtCreditLimit.Text) & "',   " & _
               " commitmentLimit = '" & CDbl(txtCommitment.Text) & "',   " & _
               " listnum = '" & cboPriceList.SelectedValue & "',   " & _
               " fathercard = '" & Trim(Replace(lblCustomerCode.Text, "'", "''")) & "',   " & _
               " VatStatus = '" & cboTaxStatus.SelectedValue & "',   " & _
               " ECVatGroup = '" & cboTaxGroupCode.SelectedValue & "',   " & _
               " WTLiable = '" & IIf(chkSubjectToWithHoldingTax.Checked = True, "1", "0") & "', " & _
               "   currencyCode = '" & cboCurrency.SelectedValue & "', " & _
               "   slpCode = '" & cboSalesPerson.SelectedValue & "', " & _
               "   territory = '" & cboTerritory.SelectedValue & "', " & _
               "   dtlastModified = now(), " & _
               "   lastModifiedByUser = '" & Session("usercd") & "'," & _
               "   U_BPGroup = '" & cboBPGroup.SelectedValue & "'," & _
               "   U_ContactPerson  = '" & cboContactPerson.SelectedValue & "'," & _
               "   U_ShipToAddress = '" & cboShipTo.SelectedValue & "'," & _
               "   U_BillToAddress = '" & cboBillTo.SelectedValue & "'," & _
               "   phone1 = '" & Replace(txtTelNo.Text, "'", "''") & "'," & _
               "   phone2 = '" & Replace(txtTelNo2.Text, "'", "''") & "'," & _
               "   U_ctype = '" & cboCType.SelectedValue & "'," & _
               strUDFFields & _
               " AreaCode      = '" & Replace(txtAreaCode.Text, "'", "''") & "', " & _
               " RegionCode    = '" & lblRegion.Text & "', " & _
               " ProvinceCode  = '" & lblProvince.Text & "', " & _
               " CityCode      = '" & cboCity.Text & "', " & _
               " barangay      = '" & Replace(txtbarangay.Text, "'", "''") & "', " & _
               " street        = '" & Replace(txtSreet.Text, "'", "''") & "', " & _
               " zipCode       = '" & cboZipcode.SelectedValue & "', " & _
                " bankCode = '" & Replace(txtbankcode.Text, "'", "''") & "', " & _
               " bankName = '" & Replace(txtbankname.Text, "'", "''") & "', " & _
               " GLAcnt   = '" & Replace(txtGLCash.Text, "'", "''") & "', " & _
               " branch   = '" & Replace(txtbranch.Text, "'", "''") & "', " & _
               "   wtcode = '" & cboWTax.SelectedValue & "', " & _
               " BPGroup1 = '" & IIf(chkBPGroup1.Checked, chkBPGroup1.Text, "") & "', " & _
               " BPGroup2 = '" & IIf(chkBPGroup2.Checked, chkBPGroup2.Text, "") & "', " & _
               " BPGroup3 = '" & IIf(chkBPGroup3.Checked, chkBPGroup3.Text, "") & "', " & _
               " BPGroup4 = '" & IIf(chkBPGroup4.Checked, chkBPGroup4.Text, "") & "', " & _
               " BPGroup5 = '" & IIf(chkBPGroup5.Checked, chkBPGroup5.Text, "") & "', " & _
               " BPGroup6 = '" & IIf(chkBPGroup6.Checked, chkBPGroup6.Text, "") & "', " & _
               " BPGroup7 = '" & IIf(chkBPGroup7.Checked, chkBPGroup7.Text, "") & "', " & _
               " BPGroup8 = '" & IIf(chkBPGroup8.Checked, chkBPGroup8.Text, "") & "', " & _
               " isMotherBP = " & cboMotherBP.SelectedValue & " " & _
               "Where code= '" & Trim(Replace(txtCode.Text, "'", "''")) & "'"


        End If

        cls.RunSQL(strSQL, Session("dbName"))

        Try


            ShowPopupMessage("Record Successfully Updated!", "Saved!", PopupMessageType.Message)

            EnableFields(False)
            ShowAddressLinks(False)
            Session("code") = txtCode.Text
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True

        Catch ex As Exception
            ShowPopupMessage("Error:" + Replace(ex.Message, "'", ""), "Error!", PopupMessageType.Message)

        End Try

    End Sub


End Class
