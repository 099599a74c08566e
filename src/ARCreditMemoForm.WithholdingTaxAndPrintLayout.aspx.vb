Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

#Region "Dimension"
    ''' <summary>
    ''' Copies the code in column 0 of the picked dimension row into one of the five OcrCode boxes
    ''' on a line of gvList. The hidden label lblGvRow holds that line's row index, and
    ''' lblGvDimcoded says which of the five boxes receives the code.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim selectedValue As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lbldim As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblrow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' The stored row index must still point to a row in gvList's current binding, or this
        ' indexer fails.
        Dim items As GridViewRow = gvList.Rows(CInt(lblrow.Text))
        Dim txtocrCode As TextBox = TryCast(items.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtocrCode2 As TextBox = TryCast(items.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtocrCode3 As TextBox = TryCast(items.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtocrCode4 As TextBox = TryCast(items.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtocrCode5 As TextBox = TryCast(items.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared numerically against 1 to 5, so a value of "3" fills
        ' txtOcrCode3. Any value outside 1 to 5 leaves every box unchanged.
        Select Case lbldim.Text
            Case 1
                txtocrCode.Text = selectedValue
            Case 2
                txtocrCode2.Text = selectedValue
            Case 3
                txtocrCode3.Text = selectedValue
            Case 4
                txtocrCode4.Text = selectedValue
            Case 5
                txtocrCode5.Text = selectedValue
        End Select
        ' Binding to Nothing empties the dimension grid before it is hidden. The registered script
        ' then closes the search popup on the client.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub
#End Region




#Region "Print Layout"
    ' If Print Layout is Added just Copy the Code below and Correct The Moduleid and DocType
    Sub GetPrintLayout()
        ' Rebuilds the print drop-down with one list item for each active layout of module 60 that
        ' matches the document type. ulPrint is cleared first, so calling this again replaces the
        ' items instead of adding to them.
        Dim SAPIntegration As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim html As String = ""
        ulPrint.Controls.Clear()

        ' Only the first character of the selected document type is matched. For example, "S1"
        ' filters on "S", and an empty selection filters on "".
        strSQL = "SELECT layoutID, " _
        & "        layoutName FROM RPTLOUT Where isActive=1 " _
        & "     and moduleID = '" & 60 & "' " _
        & "     and docType = '" & Mid(cboDocType.SelectedValue, 1, 1) & "' "
        dt = SAPIntegration.GetSQLQuery(strSQL, Session("dbName"))
        For Each r In dt.Rows
            ' Each link opens the report in a new window for the session's transNo. The "return
            ' false" stops the "#" href from navigating.
            html = "<li style='padding-6'>" _
                & "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 60 & "&l=" & r("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " _
                & "         <div class='dropdown-message small'>" & r("layoutName") & "</div> " _
                & "       </a> " _
                & "       <div class='dropdown-divider'></div>  " _
                & " </li> "
            ulPrint.Controls.Add(New LiteralControl(html))

        Next
    End Sub
#End Region

#Region "WithHoldingTax"
    ''' <summary>
    ''' Loads the withholding-tax lines of the memo into gridWT and totals their amounts into
    ''' txtWtaxAmount. It then decides which of Close and Add is enabled, and refreshes the code
    ''' search list.
    ''' </summary>
    Sub PopulateWithHoldingTax()
        Dim itemsDT As New DataTable
        Dim Base As New BasePage
        Dim strSQL As String = ""
        Dim BaseAmount As Double = 0

        Dim TaxableAmount As Double = 0
        ' The exchange rate is only normalised here. This method does not use it in any figure.
        If Not IsNumeric(txtExchangeRate.Text) Then
            txtExchangeRate.Text = 1
        End If


        ' A memo with no transNo yet keeps its lines under an empty transNo, so they are also
        ' filtered by the user who added them. A saved memo reads all lines with its transNo,
        ' whoever added them.
        If Session("transNo") = "" Then


            ' baseAmount does not come from the table. It is the current Liable Gross or Liable
            ' Net box value, chosen by each line's BaseType. taxableAmount and wTaxAmount take the
            ' SC columns when the currency is PHP and the FC columns otherwise.
            strSQL = "Select i.AbsEntry, " _
                & "    i.wtcode, " _
                & "    w.WtName, " _
                & "   i.rate, " _
                & "  (case i.BaseType when 'G' then '" & SqlText(txtWTaxLiableGross.Text) & "' when 'N' then '" & SqlText(txtWTaxLiableNet.Text) & "' end) as baseAmount, " _
                & "  (case '" & SqlText(cboCurrency.SelectedValue) & "' when 'PHP' then i.txblamntSC else i.txblamntFC end) as taxableAmount, " _
                & "   i.txblamntSC, " _
                & "   i.txblamntFC, " _
                & "  (case '" & SqlText(cboCurrency.SelectedValue) & "' when 'PHP' then i.wtamntSC else i.wtamntFC end) as wTaxAmount, " _
                & "   i.wtamntSC, " _
                & "   i.wtamntFC, " _
                & "   (case i.category when 'I' then 'Invoice' when 'P' then 'Payment' end) as category, " _
                & "  (case i.baseType when 'N' then 'NET' when 'G' then 'GROSS' end) as baseType, " _
                & "   i.Account From arcmInvoiceWTax i Left Join withHoldingTax w on w.wtCode=i.wtCode where i.transNo = '' " _
                & "    and i.addedByuser = '" & Session("usercd") & "' "



        Else

            strSQL = "Select i.AbsEntry, " _
                & "    i.wtcode, " _
                & "    w.WtName, " _
                & "   i.rate, " _
                & "  (case i.BaseType when 'G' then '" & SqlText(txtWTaxLiableGross.Text) & "' when 'N' then '" & SqlText(txtWTaxLiableNet.Text) & "' end) as baseAmount, " _
                & "  (case '" & SqlText(cboCurrency.SelectedValue) & "' when 'PHP' then i.txblamntSC else i.txblamntFC end) as taxableAmount, " _
                & "   i.txblamntSC, " _
                & "   i.txblamntFC, " _
                & "  (case '" & SqlText(cboCurrency.SelectedValue) & "' when 'PHP' then i.wtamntSC else i.wtamntFC end) as wTaxAmount, " _
                & "   i.wtamntSC, " _
                & "   i.wtamntFC, " _
                & "   (case i.category when 'I' then 'Invoice' when 'P' then 'Payment' end) as category, " _
                & "  (case i.baseType when 'N' then 'NET' when 'G' then 'GROSS' end) as baseType, " _
                & "   i.Account From arcmInvoiceWTax i Left Join withHoldingTax w on w.wtCode=i.wtCode where i.transNo = '" & Session("transNo") & "' "

        End If
        itemsDT = Base.GetSQLQuery(strSQL, Session("dbName"))
        gridWT.DataSource = itemsDT
        gridWT.DataBind()
        Dim wTaxAmount As Double = 0
        ' BaseAmount keeps only the last row's numeric baseAmount, while TaxableAmount and
        ' wTaxAmount add up every row. A null amount column would make CDbl throw. Example: two
        ' rows with base 1000 and taxable 600 and 400 give BaseAmount 1000 and TaxableAmount 1000.
        For Each r In itemsDT.Rows
            If IsNumeric(r("baseAmount")) Then BaseAmount = CDbl(r("baseAmount"))
            If cboCurrency.SelectedValue = "PHP" Then
                wTaxAmount += CDbl(r("WTAmntSC"))
            Else
                wTaxAmount += CDbl(r("WTAmntFC"))
            End If

            TaxableAmount += CDbl(r("taxableAmount"))
        Next
        If cboCurrency.SelectedValue = "" Then
            txtWtaxAmount.Text = DisplayPrice(wTaxAmount)
        Else
            If cboCurrency.SelectedValue <> "PHP" Then
                txtWtaxAmount.Text = DisplayPrice(wTaxAmount)
            Else
                txtWtaxAmount.Text = DisplayPrice(wTaxAmount)
            End If

        End If


        ' Non-numeric liable amounts become 0, so the CDbl calls below always get a number.
        If Not IsNumeric(txtWTaxLiableNet.Text) Then
            txtWTaxLiableNet.Text = 0
        End If
        If Not IsNumeric(txtWTaxLiableGross.Text) Then
            txtWTaxLiableGross.Text = 0
        End If

        ' If no taxable amount exists yet but either liable amount is positive, only Add is
        ' allowed. Otherwise Close is enabled only when the last base equals the summed taxable
        ' amount. With no lines and both liable boxes at 0, both figures are 0, so Close is
        ' enabled and Add is disabled.
        If TaxableAmount = 0 And (CDbl(txtWTaxLiableNet.Text) > 0 Or CDbl(txtWTaxLiableGross.Text) > 0) Then
            btnWTClose.Disabled = True
            btnWTAddWTax.Disabled = False
        Else
            If BaseAmount = TaxableAmount Then
                btnWTClose.Disabled = False
                btnWTAddWTax.Disabled = True
            Else
                btnWTClose.Disabled = True
                btnWTAddWTax.Disabled = False
            End If
        End If


        ' Refreshing here drops codes that were just added from the search list.
        PopulateWtaxSearch()

    End Sub


    ''' <summary>
    ''' The list is rebuilt from the current search text before the script opens the search popup.
    ''' </summary>
    Protected Sub btnSearchWTax_Click(sender As Object, e As EventArgs) Handles btnSearchWTax.Click
        PopulateWtaxSearch()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchWTax();", True)
    End Sub
    ''' <summary>
    ''' Lists at most 20 withholding codes, sorted by name. A code qualifies if it is assigned to
    ''' the customer in BpTax with bpType 'C' and is not already on this memo's lines for the
    ''' current user. Its code or name must also contain the search text.
    ''' </summary>
    Sub PopulateWtaxSearch()
        Dim dt As New DataTable
        Dim Base As New BasePage
        Dim strSQL As String = ""

        ' Session keys are case-insensitive, so "transno" reads the same value as "transNo". The
        ' exclusion matches on both the transNo and the adding user.
        strSQL = "select wtCode, " _
        & "       wtName, " _
        & "       rate From withHoldingtax i where wtcode in (select wtCode from BpTax where bpType = 'C' and code = '" & SqlText(Trim(txtCustomerCode.Text)) & "') " _
        & "   and wtcode not in (select wtcode from arcmInvoiceWTax where transNo = '" & Session("transno") & "' and addedByUser = '" & Session("usercd") & "') " _
        & "   and (wtCode like @search or wtName like @search) " _
        & "Order by wtName " _
        & "Limit 20 "
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(strSQL, Base.GetConnection(Session("dbName")))
        ' The % wrapping matches the text anywhere in the code or name. An empty search becomes
        ' "%%" and matches every row.
        cmd.Parameters.AddWithValue("@search", "%" & Trim(txtSearchWTax.Text) & "%")
        Dim adp As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
        adp.Fill(dt)
        gvWTaxList.DataSource = dt
        gvWTaxList.DataBind()

    End Sub
    Protected Sub OnRowWTDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim listItember As New DataTable
        Dim Base As New BasePage
        Dim strSQL As String = ""
        If (e.Row.RowType = DataControlRowType.DataRow) Then
        End If
    End Sub

    ''' <summary>
    ''' The LinkButton's CommandArgument is split on ";" and its first part is taken as the
    ''' AbsEntry. An argument without ";" is used whole. After the delete, the items and the code
    ''' search list are rebuilt, so the removed code can be picked again. The withholding popup is
    ''' then reopened.
    ''' </summary>
    Protected Sub DeleteWTRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim strSQL As String = ""
        Dim Base As New BasePage
        Dim mCommandArgs = (TryCast(sender, LinkButton)).CommandArgument.ToString()
        Dim mArg As String() = mCommandArgs.Split(";")
        Dim mAbsEntry = mArg(0)

        strSQL = "Delete From arcmInvoiceWTax Where AbsEntry='" & SqlText(Trim(mAbsEntry)) & "' "
        Base.RunSQL(strSQL, Session("dbName"))
        SaveSession()
        PopulateItems()
        PopulateWtaxSearch()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop(); ShowWithHoldingTaxPop();", True)
    End Sub

    ''' <summary>
    ''' Adds a line for each checked code. The code is read from cell 1 and HTML-decoded, because
    ''' bound cell text is HTML-encoded, for example "&amp;amp;" becomes "&amp;".
    ''' </summary>
    Protected Sub btnSelectWTax_Click(sender As Object, e As EventArgs) Handles btnSelectWTax.Click
        For Each Itm In gvWTaxList.Rows
            Dim chckSelect As CheckBox = TryCast(Itm.Cells(0).FindControl("chkRow"), CheckBox)
            Dim mWTaxCode As String = System.Web.HttpUtility.HtmlDecode(Itm.Cells(1).Text)
            If chckSelect.Checked = True Then
                AddWTax(mWTaxCode)
            End If
        Next
        ' The search box is cleared before the lists are rebuilt, so the next search starts
        ' unfiltered.
        txtSearchWTax.Text = ""
        PopulateWtaxSearch()
        ' PopulateWithHoldingTax rebinds gridWT with the new lines and recomputes the totals and
        ' button states.
        PopulateWithHoldingTax()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideSearchWTax(); ShowWithHoldingTaxPop();", True)
    End Sub

    ''' <summary>
    ''' Inserts one arcmInvoiceWTax line for each withholdingtax row with this code. Its transNo
    ''' comes from the session, so it is empty for a memo that is not saved yet, and that is how
    ''' PopulateWithHoldingTax finds it together with the adding user.
    ''' </summary>
    Sub AddWTax(ByVal wtCode As String)
        Dim strSQL As String = ""
        Dim Base As New BasePage
        ' Blank or non-numeric inputs fall back to 0 for the liable amounts and 1 for the exchange
        ' rate, so the CDbl calls cannot fail.
        If Not IsNumeric(txtWTaxLiableNet.Text) Then
            txtWTaxLiableNet.Text = 0
        End If
        If Not IsNumeric(txtWTaxLiableGross.Text) Then
            txtWTaxLiableGross.Text = 0
        End If
        If Not IsNumeric(txtExchangeRate.Text) Then
            txtExchangeRate.Text = 1
        End If
        Dim mLiableNET As Double = CDbl(txtWTaxLiableNet.Text)
        Dim mLiableGross As Double = CDbl(txtWTaxLiableGross.Text)
        Dim mExchangeRate As Double = CDbl(txtExchangeRate.Text)

        ' A blank or whitespace-only code inserts nothing.
        If Trim(wtCode) <> "" Then

            Dim itemsDT As New DataTable
            strSQL = "Select * From withHoldingtax where wtcode = '" & Replace(wtCode, "'", "''") & "' "
            itemsDT = Base.GetSQLQuery(strSQL, Session("dbName"))
            For Each r In itemsDT.Rows
                Dim mBaseAmount As Double = 0
                Dim mTaxableAmount As Double = 0
                Dim mRate As Double = CDbl(r("rate"))
                ' A baseType of 'N' uses Liable Net, and any other value uses Liable Gross. The
                ' variable named mTaxableAmount is the base times the rate, and it is written to
                ' the WTAmnt columns. Example: rate 2 and net 50000 give TaxbleAmnt 50000 and
                ' WTAmnt 1000.
                If r("baseType") = "N" Then
                    mBaseAmount = mLiableNET
                    mTaxableAmount = mBaseAmount * (mRate / 100)
                Else
                    mBaseAmount = mLiableGross
                    mTaxableAmount = mBaseAmount * (mRate / 100)
                End If

                ' The FC columns are the SC values times the exchange rate. With a rate of 2, the
                ' example above gives TxblAmntFC 100000 and WTAmntFC 2000. Applied amounts start
                ' at 0 and RoundType starts empty.
                strSQL = "Insert Into arcmInvoiceWTax (" _
                                        & "   WTCode, " _
                                        & "   Rate, " _
                                        & "   TaxbleAmnt, " _
                                        & "   TxblAmntSC, " _
                                        & "   TxblAmntFC, " _
                                        & "   WTAmnt, " _
                                        & "   WTAmntSC, " _
                                        & "   WTAmntFC, " _
                                        & "   ApplAmnt, " _
                                        & "   ApplAmntSC, " _
                                        & "   ApplAmntFC, " _
                                        & "   Category, " _
                                        & "   baseType, " _
                                        & "   Account, " _
                                        & "   RoundType, " _
                                        & "   transNo, " _
                                        & "   dtAdded, " _
                                        & "   addedByUser )" _
                                        & " values ( " _
                                        & "   '" & SqlText(wtCode) & "', " _
                                        & "   '" & mRate & "', " _
                                        & "   '" & mBaseAmount & "', " _
                                        & "   '" & mBaseAmount & "', " _
                                        & "   '" & mBaseAmount * mExchangeRate & "', " _
                                        & "   '" & mTaxableAmount & "', " _
                                        & "   '" & mTaxableAmount & "', " _
                                        & "   '" & mTaxableAmount * mExchangeRate & "', " _
                                        & "   0, " _
                                        & "   0, " _
                                        & "   0, " _
                                        & "   '" & r("category") & "', " _
                                        & "   '" & r("baseType") & "', " _
                                        & "   '" & r("Account") & "', " _
                                        & "   '', " _
                                        & "   '" & Session("transno") & "', " _
                                        & "   now(), " _
                                        & "   '" & Session("usercd") & "' " _
                                        & ") "
                Base.RunSQL(strSQL, Session("dbName"))
            Next
        End If

    End Sub
    ''' <summary>
    ''' Works in two passes over gridWT. The first pass checks that the entered tax amounts add up
    ''' to the base amount, and the second pass writes each row. If the check fails, the popup is
    ''' shown again with a message and nothing is written.
    ''' </summary>
    Protected Sub btnApplyWTAdd_Click(sender As Object, e As EventArgs) Handles btnApplyWTAdd.Click

        Dim strSQL As String = ""
        Dim Base As New BasePage
        Dim itemsDT As New DataTable

        Dim Total As Double = 0
        Dim baseAmount As Double = 0
        lblWTMessage.Text = ""
        For Each r As GridViewRow In gridWT.Rows
            Dim mTaxamount As TextBox = DirectCast(r.FindControl("txtTaxAmount"), TextBox)
            Dim mWTax As TextBox = DirectCast(r.FindControl("txtWtax"), TextBox)
            Dim AbsEntry As Label = DirectCast(r.FindControl("lblAbsEntry"), Label)
            ' Non-numeric entries are set to 0 in the box itself, so the user sees the value that
            ' was used.
            If Not IsNumeric(mTaxamount.Text) Then
                mTaxamount.Text = 0
            End If
            If Not IsNumeric(mWTax.Text) Then
                mWTax.Text = 0
            End If

            Dim mLbltBaseAmount As Label = DirectCast(r.FindControl("lblbaseAmount"), Label)

            ' baseAmount keeps only the last row's label, while Total adds every row. Example: a
            ' base of 1000 passes with 600 and 400 but fails with 600 and 300. An empty grid
            ' compares 0 to 0 and passes.
            baseAmount = CDbl(mLbltBaseAmount.Text)
            Total += CDbl(mTaxamount.Text)
        Next

        If baseAmount <> Total Then
            lblWTMessage.Text = "Total Tax Amount is not equal to the Base Amount."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideWithHoldingTaxPop(); ShowWithHoldingTaxPop(); ", True)
            Exit Sub
        End If

        ' Each row's SC columns get the entered amounts, and its FC columns get those amounts
        ' times the exchange rate. For example, 600 at a rate of 1.5 stores 900.
        For Each r As GridViewRow In gridWT.Rows
            Dim mTaxamount As TextBox = DirectCast(r.FindControl("txtTaxAmount"), TextBox)
            Dim mWTax As TextBox = DirectCast(r.FindControl("txtWtax"), TextBox)
            Dim AbsEntry As Label = DirectCast(r.FindControl("lblAbsEntry"), Label)
            If Not IsNumeric(mTaxamount.Text) Then
                mTaxamount.Text = 0
            End If
            If Not IsNumeric(mWTax.Text) Then
                mWTax.Text = 0
            End If
            If Not IsNumeric(txtExchangeRate.Text) Then
                txtExchangeRate.Text = 1
            End If
            strSQL = "Update arcmInvoiceWTax set " _
                & "   TaxbleAmnt = '" & CDbl(mTaxamount.Text) & "', " _
                & "   TxblAmntSC = '" & CDbl(mTaxamount.Text) & "', " _
                & "   TxblAmntFC = '" & CDbl(mTaxamount.Text) * CDbl(txtExchangeRate.Text) & "', " _
                & "   WTAmnt = '" & CDbl(mWTax.Text) & "', " _
                & "   WTAmntSC = '" & CDbl(mWTax.Text) & "', " _
                & "   WTAmntFC = '" & CDbl(mWTax.Text) * CDbl(txtExchangeRate.Text) & "' Where " _
                & " AbsEntry = '" & SqlText(AbsEntry.Text) & "' "
            Base.RunSQL(strSQL, Session("dbName"))

        Next

        ' After the updates are written, the items are rebuilt and the popup is closed on the
        ' client.
        PopulateItems()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideWithHoldingTaxPop();", True)

    End Sub

    ''' <summary>
    ''' Switches gridWT between editable and read-only. The switch covers each tax-amount box, the
    ''' first column's visibility and the Apply button. The boxes are changed only on the rows that
    ''' are bound now, so a later DataBind creates rows with the markup's defaults.
    ''' </summary>
    Sub EnableDisableWTList(ByVal mEnable As Boolean)
        For Each r In gridWT.Rows
            Dim txtTaxamount As TextBox = TryCast(r.Cells(0).FindControl("txtTaxAmount"), TextBox)
            txtTaxamount.Enabled = mEnable
        Next

        gridWT.Columns(0).Visible = mEnable
        btnApplyWTAdd.Visible = mEnable
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return Replace(Replace(Convert.ToString(value), "\", "\\"), "'", "''")
    End Function
#End If

#End Region


    ''' <summary>
    ''' Creates the header and line UDF controls during Init on every request, so these dynamic
    ''' controls exist before view state and posted values are loaded. Trim of a missing session
    ''' value gives "", so the controls are skipped when no database is set.
    ''' </summary>
    Sub pnlUDF_Init(ByVal sender As Object, ByVal e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            Call CreateHeaderUDF()
            Call CreateLineUDF()
        End If
    End Sub
End Class
