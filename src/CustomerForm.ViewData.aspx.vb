' Loads one customer record, chosen by the code typed into txtCode, from a MySQL database and
' copies its columns into the customer form's controls. ViewData first reads the custom-field
' definitions for g_TableName and turns them into extra select columns. It then runs one query
' that joins the customer table with the city table, through BasePage.GetSQLQuery against the
' database named in Session("dbName"). The first returned row fills, in order, the standard text
' boxes and drop-downs, the eight property checkboxes, the discount fields and finally the
' user-defined controls inside pnlUDF. PopulateZipCode is called partway through, before the zip
' code is selected.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI.WebControls
Partial Public Class CustomerForm
    Inherits System.Web.UI.Page

    Sub ViewData()

        Dim clsbase As New BasePage
        Dim ds As New DataTable
        Dim strSQL As String = ""
        Dim strFields As String = ""
        Dim dtCustomField As New DataTable

        ' Each custom-field row supplies aliasID, datatype and validationType, and its value is
        ' read from the customer column named U_ plus the aliasID.
        dtCustomField = CustomFields(g_TableName)

        For Each dr In dtCustomField.Rows
            ' Date fields are cast to date before ifnull, so a null becomes '' and a set value
            ' comes back as a date. For aliasID "Region", the other branch adds
            ' "ifnull(U_Region,'') as U_Region,". Every entry ends with a comma because strFields
            ' is spliced in between the branch column and the agencyname subquery. With no custom
            ' fields, strFields stays empty and the query still reads "branch, IFNULL(...)".
            If dr("datatype") = "D" Then
                strFields += "ifnull(CAST(U_" & dr("aliasID") & " as date),'') as U_" & dr("aliasID") & ","
            Else
                strFields += "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If
        Next

        ' Every nullable column is wrapped in ifnull, so the assignments below get text or numbers
        ' instead of DBNull. Amounts default to '0', while slpcode and territory default to '-1'.
        ' The left join keeps a customer that has no matching city row, and its city columns then
        ' become ''. agencyname is the customerName of the customer whose code equals this row's
        ' fathercard. The typed code is trimmed and passed through MySqlHelper.EscapeString before
        ' being placed in the quoted literal.
        strSQL = "select code," & _
                     "       customerName," & _
                     "       ifnull(lastname,'') as lastname," & _
                     "       ifnull(firstname,'') as firstname," & _
                     "       ifnull(middlename,'') as middlename," & _
                     "       ifnull(address,'') as address," & _
                     "       ifnull(mobileNo,'') as mobileNo," & _
                     "       ifnull(creditLimit,'0') as creditLimit," & _
                     "       ifnull(commitmentLimit,'0') as commitmentLimit," & _
                     "       ifnull(accountBalance,'0') as accountBalance," & _
                     "       ifnull(deliveries,'0') as deliveries," & _
                     "       ifnull(orders,'0') as orders," & _
                     "       ifnull(opportunities,'0') as opportunities," & _
                     "       ifnull(listnum,'0') as listnum," & _
                     "       ifnull(fathercard,'') as fathercard," & _
                     "       ifnull(VatStatus,'') as VatStatus," & _
                     "       ifnull(ECVatGroup,'') as ECVatGroup," & _
                     "       ifnull(WTLiable,'') as WTLiable," & _
                     "       ifnull(paymentTerms,'') as paymentTerms," & _
                     "       ifnull(slpcode,'-1') as slpcode," & _
                     "       ifnull(territory,'-1') as territory," & _
                     "       ifnull(tinNo,'') as tinNo," & _
                     "       ifnull(email,'') as email," & _
                     "       ifnull(currencyCode,'') as currencyCode," & _
                     "       ifnull(BPGroup1,'') as BPGroup1," & _
                     "       ifnull(BPGroup2,'') as BPGroup2," & _
                     "       ifnull(BPGroup3,'') as BPGroup3," & _
                     "       ifnull(BPGroup4,'') as BPGroup4," & _
                     "       ifnull(BPGroup5,'') as BPGroup5," & _
                     "       ifnull(BPGroup6,'') as BPGroup6," & _
                     "       ifnull(BPGroup7,'') as BPGroup7," & _
                     "       ifnull(BPGroup8,'') as BPGroup8," & _
                     "       ifnull(U_disc1,'0') as U_disc1," & _
                     "       ifnull(U_disc2,'0') as U_disc2," & _
                     "       ifnull(U_disc3,'0') as U_disc3," & _
                     "       ifnull(U_disc4,'0') as U_disc4," & _
                     "       ifnull(U_discbase1,'') as U_discbase1," & _
                     "       ifnull(U_discbase2,'') as U_discbase2," & _
                     "       ifnull(U_discbase3,'') as U_discbase3," & _
                     "       ifnull(U_discbase4,'') as U_discbase4," & _
                     "       ifnull(U_BPGroup,'') as U_BPGroup," & _
                     "       ifnull(U_ContactPerson,'') as U_ContactPerson," & _
                     "       ifnull(U_ShipToAddress,'') as U_ShipToAddress," & _
                     "       ifnull(U_BillToAddress,'') as U_BillToAddress," & _
                     "       ifnull(phone1,'') as phone1," & _
                     "      ifnull(phone2,'') as phone2," & _
                     "      ifnull(U_ctype,'') as U_ctype," & _
                     "      ifnull(wtcode,'') as wtcode," & _
                     "      ifnull(C.AreaCode,'') as AreaCode," & _
                     "       ifnull(d.RegionName,'') as regionName," & _
                     "       ifnull(d.ProvinceName,'') as provinceName," & _
                     "       ifnull(c.CityCode,'') as CityCode," & _
                     "       ifnull(Concat(d.cityName,' - ',d.ProvinceName),'') as CityName," & _
                     "       ifnull(barangay,'') as barangay," & _
                     "       ifnull(street,'') as street," & _
                     "       ifnull(zipCode,'0') as zipCode," & _
                     "       ifnull(bankCode,'') as bankCode," & _
                     "       ifnull(bankName,'') as bankName," & _
                     "       ifnull(GLAcnt,'') as GLAcnt," & _
                     "       ifnull(branch,'') as branch, " & strFields & _
                     "      IFNULL((select customername from customer where code = c.fathercard limit 1),'') agencyname," & _
                     "       IFNULL(isMotherBP, 0) AS isMotherBP " & _
                     " From Customer c " & _
                     "left JOIN city d on c.cityCode = d.cityCode" & _
                     " Where Code='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "' "

        ' The result comes back as a DataTable. When no customer matches, the loop below never
        ' runs and every control keeps its previous content.
        ds = clsbase.GetSQLQuery(strSQL, Session("dbName"))

        For Each dr In ds.Rows
            txtName.Text = dr("customerName")
            txtLastName.Text = dr("lastname")
            txtFirstName.Text = dr("firstname")
            txtMiddleName.Text = dr("middlename")
            txtAddress.Text = dr("address")
            txtMobileNo.Text = dr("mobileNo")
            txtEmail.Text = dr("email")
            txtTinNo.Text = dr("tinNo")
            ' A drop-down must already hold an item with the assigned value; otherwise ASP.NET
            ' raises ArgumentOutOfRangeException. This applies to every SelectedValue assignment
            ' in this loop.
            cboPaymentTerms.SelectedValue = dr("paymentTerms")
            ' FormatPrice formats the amount columns, which the query turns from null into '0'.
            txtCreditLimit.Text = FormatPrice(dr("creditLimit"))
            txtCommitment.Text = FormatPrice(dr("commitmentLimit"))
            txtBalance.Text = FormatPrice(dr("accountBalance"))
            txtDeliveries.Text = FormatPrice(dr("deliveries"))
            txtOrders.Text = FormatPrice(dr("orders"))
            txtOpportunities.Text = FormatPrice(dr("opportunities"))

            cboWTax.SelectedValue = dr("wtcode")
            cboCType.SelectedValue = dr("U_ctype")

            cboPriceList.SelectedValue = dr("listnum")
            cboSalesPerson.SelectedValue = dr("slpcode")
            ' The consolidating partner is shown by name, taken from the agencyname subquery,
            ' while its code goes into lblCustomerCode.
            txtConsolidatingBP.Text = dr("agencyname")

            lblCustomerCode.Text = dr("fathercard")
            cboTaxStatus.SelectedValue = dr("VatStatus")
            cboTaxGroupCode.SelectedValue = dr("ECVatGroup")
            cboTerritory.SelectedValue = dr("Territory")
            cboCurrency.SelectedValue = dr("currencyCode")

            ' Both city controls receive the bare city code. txtcity gets the joined text, so city
            ' "A" in province "B" shows as "A - B", and a missing city row shows ''.
            cboCity2.Text = dr("cityCode")
            cboCity.Text = dr("cityCode")
            txtcity.Text = dr("CityName")


            txtRegion.Text = dr("regionName")
            txtProvince.Text = dr("provinceName")
            ' PopulateZipCode runs after the region and province text boxes are filled and before
            ' cboZipcode is selected, so the selection is applied to whatever list it leaves.
            PopulateZipCode()
            cboZipcode.SelectedValue = dr("zipCode")
            txtbarangay.Text = dr("barangay")
            txtSreet.Text = dr("street")

            txtAreaCode.Text = dr("areaCode")
            txtbankcode.Text = dr("bankcode")
            txtbankname.Text = dr("bankName")

            txtGLCash.Text = dr("GLAcnt")
            txtbranch.Text = dr("branch")
            ' isMotherBP defaults to 0 when null, so a customer without the flag selects the 0
            ' item.
            cboMotherBP.SelectedValue = dr("isMotherBP")

            ' The box is ticked only when the trimmed value is exactly "1". An empty value, or any
            ' other value, leaves it unticked.
            If Trim(dr("WTLiable")) = "1" Then
                chkSubjectToWithHoldingTax.Checked = True
            Else
                chkSubjectToWithHoldingTax.Checked = False
            End If

            ' Each of the eight properties follows the same rule. A non-blank value becomes the
            ' checkbox caption and ticks it. A blank value restores the default caption and
            ' unticks it, so BPGroup3 = '' shows "Business Partners Property 3" unchecked. Both
            ' branches set both values, so a previous customer's state never carries over.
            If Trim(dr("BPGroup1")) <> "" Then
                chkBPGroup1.Text = dr("BPGroup1")
                chkBPGroup1.Checked = True
            Else
                chkBPGroup1.Text = "Business Partners Property 1"
                chkBPGroup1.Checked = False
            End If

            If Trim(dr("BPGroup2")) <> "" Then
                chkBPGroup2.Text = dr("BPGroup2")
                chkBPGroup2.Checked = True
            Else
                chkBPGroup2.Text = "Business Partners Property 2"
                chkBPGroup2.Checked = False
            End If

            If Trim(dr("BPGroup3")) <> "" Then
                chkBPGroup3.Text = dr("BPGroup3")
                chkBPGroup3.Checked = True
            Else
                chkBPGroup3.Text = "Business Partners Property 3"
                chkBPGroup3.Checked = False
            End If

            If Trim(dr("BPGroup4")) <> "" Then
                chkBPGroup4.Text = dr("BPGroup4")
                chkBPGroup4.Checked = True
            Else
                chkBPGroup4.Text = "Business Partners Property 4"
                chkBPGroup4.Checked = False
            End If

            If Trim(dr("BPGroup5")) <> "" Then
                chkBPGroup5.Text = dr("BPGroup5")
                chkBPGroup5.Checked = True
            Else
                chkBPGroup5.Text = "Business Partners Property 5"
                chkBPGroup5.Checked = False
            End If

            If Trim(dr("BPGroup6")) <> "" Then
                chkBPGroup6.Text = dr("BPGroup6")
                chkBPGroup6.Checked = True
            Else
                chkBPGroup6.Text = "Business Partners Property 6"
                chkBPGroup6.Checked = False
            End If

            If Trim(dr("BPGroup7")) <> "" Then
                chkBPGroup7.Text = dr("BPGroup7")
                chkBPGroup7.Checked = True
            Else
                chkBPGroup7.Text = "Business Partners Property 7"
                chkBPGroup7.Checked = False
            End If

            If Trim(dr("BPGroup8")) <> "" Then
                chkBPGroup8.Text = dr("BPGroup8")
                chkBPGroup8.Checked = True
            Else
                chkBPGroup8.Text = "Business Partners Property 8"
                chkBPGroup8.Checked = False
            End If

            ' Each discount rate is shown through DisplayPercent, and its base text goes into the
            ' label beside it. A null rate arrives as '0' and a null base as ''.
            txtDiscount1.Text = DisplayPercent(dr("U_disc1"))
            lblDiscount1.Text = dr("U_discbase1")
            txtDiscount2.Text = DisplayPercent(dr("U_disc2"))
            lblDiscount2.Text = dr("U_discbase2")
            txtDiscount3.Text = DisplayPercent(dr("U_disc3"))
            lblDiscount3.Text = dr("U_discbase3")
            txtDiscount4.Text = DisplayPercent(dr("U_disc4"))
            lblDiscount4.Text = dr("U_discbase4")

            cboBPGroup.SelectedValue = dr("U_BPGroup")
            cboContactPerson.SelectedValue = dr("U_ContactPerson")
            cboShipTo.SelectedValue = dr("U_ShipToAddress")
            cboBillTo.SelectedValue = dr("U_BillToAddress")
            txtTelNo.Text = dr("phone1")
            txtTelNo2.Text = dr("phone2")

            ' A second pass over the same custom-field rows fills the controls in pnlUDF. It finds
            ' each control by the name txtU_ or cboU_ plus the aliasID, so the panel's control
            ' names must follow that pattern.
            For Each dr2 In dtCustomField.Rows
                If Trim(strFields) = "" Then
                    strFields = "ifnull(U_" & dr2("aliasID") & ",'') as U_" & dr2("aliasID") & ","
                Else
                    strFields = strFields & "ifnull(U_" & dr2("aliasID") & ",'') as U_" & dr2("aliasID") & ","
                End If
                ' For dataType "A", validationType "N" maps to a text box and "V" to a drop-down.
                ' Any other validationType leaves the field undisplayed.
                If dr2("dataType") = "A" Then
                    Select Case dr2("validationType")
                        Case "N"
                            Dim txtClass As TextBox = pnlUDF.FindControl("txtU_" & dr2("aliasID"))
                            txtClass.Text = dr("U_" & dr2("aliasID"))
                        Case "V"
                            Dim cboClass As DropDownList = pnlUDF.FindControl("cboU_" & dr2("aliasID"))
                            cboClass.SelectedValue = dr("U_" & dr2("aliasID"))
                    End Select
                ElseIf dr2("dataType") = "N" Then
                    Select Case dr2("validationType")
                        Case "N"
                            Dim txtClass As TextBox = pnlUDF.FindControl("txtU_" & dr2("aliasID"))
                            ' Numeric fields shown in a text box go through DisplayPrice, unlike
                            ' "A" fields, which are shown raw.
                            txtClass.Text = DisplayPrice(dr("U_" & dr2("aliasID")))
                        Case "V"
                            Dim cboClass As DropDownList = pnlUDF.FindControl("cboU_" & dr2("aliasID"))
                            cboClass.SelectedValue = dr("U_" & dr2("aliasID"))
                    End Select
                ElseIf dr2("dataType") = "D" Then
                    ' Date fields always use a text box, whatever their validationType. They
                    ' receive '' or the date produced by the CAST in the custom-field select list.
                    Dim txtClass As TextBox = pnlUDF.FindControl("txtU_" & dr2("aliasID"))
                    txtClass.Text = dr("U_" & dr2("aliasID"))
                End If
            Next
            ' Leaving after the first row means only one record is ever shown, even if the query
            ' returns several rows for the same code.
            Exit For

        Next
    End Sub

End Class
