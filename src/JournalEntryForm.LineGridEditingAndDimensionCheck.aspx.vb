' Drives the journal entry line grid: it creates text boxes for active user-defined line fields,
' formats and totals the amount columns as rows bind, and keeps the ViewState DataTable "dt" in
' step with what the user typed. StoreGridData copies each grid row's inputs back into "dt" by
' position. The text-changed and row-deleting handlers call it before they change or rebind the
' grid through BindGrid, so edits on other rows survive the rebind. Debit and credit totals build
' up in totalDebit and totalCredit as data rows bind and are written out on the footer.
' ValidateDimension checks a row's dimension code boxes against the dimension table.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class JournalEntryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs for every row the grid creates, including on postback. Dynamic text boxes must be
    ''' rebuilt on each request so that their posted values and TextChanged events reach the server.
    ''' Only data rows get user-defined field boxes.
    ''' </summary>
    Protected Sub gvlist_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim oDt As New DataTable
        Dim oBP As New BasePage
        Dim sSQL As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            'add udf
            sSQL = "Select tableID, " &
                   "       fieldID, " &
                   "       aliasID, " &
                   "       descr, " &
                   "       datatype, " &
                   "       structureType, " &
                   "       typeSize, " &
                   "       validationType, " &
                   "       isActive, " &
                   "       notNull from OUDF Where isActive = 1 " &
                   "   and tableID = 'JEL' "
            ' The field list for table 'JEL' is queried again for each data row created.
            oDt = oBP.GetSQLQuery(sSQL, Session("dbName"))
            For Each dr In oDt.Rows
                Dim validationType = dr("validationType")

                ' Only fields with validation type "N" get a text box.
                If validationType = "N" Then
                    'add textbox
                    Dim i As Integer = 0
                    Dim txtU_ As New TextBox
                    ' The ID "txt" plus aliasID is how OnRowDataBound and StoreGridData find this
                    ' box again, pairing it with the data column "U_" plus aliasID.
                    txtU_.ID = "txt" & dr("aliasID")
                    ' AutoPostBack with the TextChanged handler makes each edit post back, so
                    ' ValuesTextBox_TextChanged can save the grid and move focus.
                    txtU_.AutoPostBack = True
                    AddHandler txtU_.TextChanged, AddressOf ValuesTextBox_TextChanged

                    ' i is still 0 at this point, because the column search below has not run yet.
                    txtU_.Attributes.Add("onblur", "ItemLostFocus('txt" & dr("aliasID") & "'," & i & ")")
                    'to GridView Column
                    Dim row As GridViewRow = gvList.HeaderRow
                    ' i tracks the header cell's position, so the box lands in the data cell under
                    ' the header whose text equals the field's descr. If no header matches, the
                    ' box is never added to the row.
                    For Each tc As DataControlFieldCell In row.Cells
                        If tc.Text = dr("descr") Then
                            e.Row.Cells(i).Controls.Add(txtU_)
                        End If
                        i = i + 1
                    Next

                ElseIf validationType = "V" Then

                End If
            Next
        Else
        End If
    End Sub
    ''' <summary>
    ''' Handles data, header and footer rows separately. Data rows fill the tax code list, format
    ''' the amounts, add them to the running totals, set the delete confirmation and load
    ''' user-defined values. The header row shows or hides dimension columns. The footer shows the
    ''' totals.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        Dim oDt As New DataTable
        Dim oBP As New BasePage
        Dim sSQL As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim lblType As Label = DirectCast(e.Row.FindControl("lblType"), Label)
            Select Case lblType.Text
                Case Is = 1
                Case Is = 2
                Case Is = 3
                Case Else
            End Select
            Dim txtDebitFC As TextBox = DirectCast(e.Row.FindControl("txtDebitFC"), TextBox)
            Dim txtCreditFC As TextBox = DirectCast(e.Row.FindControl("txtCreditFC"), TextBox)
            Dim txtDebit As TextBox = DirectCast(e.Row.FindControl("txtDebit"), TextBox)
            Dim txtCredit As TextBox = DirectCast(e.Row.FindControl("txtCredit"), TextBox)
            Dim txtDebitSC As TextBox = DirectCast(e.Row.FindControl("txtDebitSC"), TextBox)
            Dim txtCreditSC As TextBox = DirectCast(e.Row.FindControl("txtCreditSC"), TextBox)
            Dim txtetTC As String = DirectCast(e.Row.FindControl("lblTaxCode"), Label).Text
            Dim CboGVTaxCode As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim dtTaxCode As New DataTable

            ' The union puts a blank code first, so a line with no tax code still matches an item.
            ' A saved code no longer active is added to the list, so the line keeps it.
            sSQL = "(select '' as code) Union (select code from taxgroup where isactive=1) Order by Code "
            dtTaxCode = oBP.GetSQLQuery(sSQL, Session("dbName"))
            CboGVTaxCode.DataSource = dtTaxCode
            CboGVTaxCode.DataTextField = "code"
            CboGVTaxCode.DataValueField = "code"
            CboGVTaxCode.DataBind()
            ' Setting SelectedValue to a value missing from the list raises an error. Adding the
            ' saved code first makes the assignment below always find an item.
            If CboGVTaxCode.Items.FindByValue(txtetTC) Is Nothing Then
                CboGVTaxCode.Items.Add(New ListItem(txtetTC, txtetTC))
            End If
            CboGVTaxCode.SelectedValue = txtetTC

            ' Each debit/credit pair works the same way. A numeric side is passed through
            ' DispayForAccount, and if that gives non-empty text, the opposite side becomes 0.
            ' Non-numeric text is cleared to empty.
            If IsNumeric(txtDebitFC.Text) Then
                txtDebitFC.Text = DispayForAccount(txtDebitFC.Text)
                If txtDebitFC.Text <> "" Then
                    txtCreditFC.Text = 0
                End If
            Else
                txtDebitFC.Text = ""
            End If
            ' This runs after the debit check, which may already have set the credit to 0. In that
            ' case the credit is numeric here, and if DispayForAccount returns non-empty text for
            ' it, the debit is set to 0 in turn.
            If IsNumeric(txtCreditFC.Text) Then
                txtCreditFC.Text = DispayForAccount(txtCreditFC.Text)
                If txtCreditFC.Text <> "" Then
                    txtDebitFC.Text = 0
                End If
            Else
                txtCreditFC.Text = ""
            End If
            If IsNumeric(txtDebit.Text) Then
                ' The raw text is added before formatting, so the footer totals come from the
                ' bound values rather than the display strings.
                totalDebit += txtDebit.Text
                txtDebit.Text = DispayForAccount(txtDebit.Text)
                If txtDebit.Text <> "" Then
                    txtCredit.Text = 0
                End If
            Else
                txtDebit.Text = ""
            End If
            If IsNumeric(txtCredit.Text) Then
                totalCredit += txtCredit.Text
                txtCredit.Text = DispayForAccount(txtCredit.Text)
                If txtCredit.Text <> "" Then
                    txtDebit.Text = 0
                End If
            Else
                txtCredit.Text = ""
            End If
            If IsNumeric(txtDebitSC.Text) Then
                txtDebitSC.Text = DispayForAccount(txtDebitSC.Text)
                If txtDebitSC.Text <> "" Then
                    txtCreditSC.Text = 0
                End If
            Else
                txtDebitSC.Text = ""
            End If
            If IsNumeric(txtCreditSC.Text) Then
                txtCreditSC.Text = DispayForAccount(txtCreditSC.Text)
                If txtCreditSC.Text <> "" Then
                    txtDebitSC.Text = 0
                End If
            Else
                txtCreditSC.Text = ""
            End If

            ' Cell 1 supplies the text shown in the confirm prompt. Cell 22 is expected to hold
            ' the delete button, so moving grid columns changes both.
            Dim docNum As String = e.Row.Cells(1).Text

            For Each button As Button In e.Row.Cells(22).Controls.OfType(Of Button)()
                If button.CommandName = "Delete" Then
                    ' Returning false from onclick when the user cancels stops the postback, so
                    ' OnRowDeleting never runs.
                    button.Attributes("onclick") = "if(!confirm('Do you want to delete " & docNum & "?')){ return false; };"
                End If
            Next


            'add udf row entry
            Dim oDTUDF As New DataTable
            sSQL = "Select tableID, " &
                   "       fieldID, " &
                   "       aliasID, " &
                   "       descr, " &
                   "       datatype, " &
                   "       structureType, " &
                   "       typeSize, " &
                   "       validationType, " &
                   "       isActive, " &
                   "       notNull from OUDF Where isActive = 1 " &
                   "   and tableID = 'JEL' "
            oDTUDF = oBP.GetSQLQuery(sSQL, Session("dbName"))
            For Each dr In oDTUDF.Rows
                Dim validationType = dr("validationType")
                If validationType = "N" Then
                    ' FindControl returns Nothing when RowCreated placed no box for this field,
                    ' for example when no header matched its descr, so that field is skipped.
                    Dim txtValue As TextBox = DirectCast(e.Row.FindControl("txt" & dr("aliasID")), TextBox)
                    If txtValue IsNot Nothing Then
                        ' The bound DataItem is read as a DataRowView, and the value comes from
                        ' its column "U_" plus aliasID.
                        txtValue.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr("aliasID")).ToString()
                    End If
                ElseIf validationType = "V" Then

                End If
            Next
        ElseIf e.Row.RowType = DataControlRowType.Header Then

            ShowAndHideDimension(e.Row, gvList)

        ElseIf e.Row.RowType = DataControlRowType.Footer Then

            Dim litTotalDebit As Literal = DirectCast(e.Row.FindControl("litTotalDebit"), Literal)
            Dim litTotalCredit As Literal = DirectCast(e.Row.FindControl("litTotalCredit"), Literal)

            ' The footer binds after all data rows, so totalDebit and totalCredit hold the sums of
            ' the rows bound so far.
            litTotalDebit.Text = DispayForAccount(totalDebit)
            litTotalCredit.Text = DispayForAccount(totalCredit)

            ' The difference is added on the smaller side, under a line break. For example, debit
            ' 100 and credit 60 show 60 and then 40 under the credit total.
            If totalDebit > totalCredit Then
                litTotalCredit.Text = litTotalCredit.Text & "<br/>" & DispayForAccount(totalDebit - totalCredit)
            ElseIf totalDebit < totalCredit Then
                litTotalDebit.Text = litTotalDebit.Text & "<br/>" & DispayForAccount(totalCredit - totalDebit)
            Else

            End If


        End If
    End Sub

    ''' <summary>
    ''' Saves all typed values into "dt" before rebinding, because BindGrid rebuilds the rows from
    ''' that table and would otherwise drop the edit.
    ''' </summary>
    Protected Sub ValuesTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        StoreGridData()
        BindGrid()

        ' The control named in txtDimCode picks the next box to focus in the row given by txtRow,
        ' in the order DebitFC, CreditFC, Debit, Credit, Remarks. Any other name leaves focus
        ' unchanged.
        Select Case txtDimCode.Text
            Case "txtDebitFC"
                Dim txtCreditFC As TextBox = DirectCast(gvList.Rows(txtRow.Text).FindControl("txtCreditFC"), TextBox)
                txtCreditFC.Focus()
            Case "txtCreditFC"
                Dim txtDebit As TextBox = DirectCast(gvList.Rows(txtRow.Text).FindControl("txtDebit"), TextBox)
                txtDebit.Focus()
            Case "txtDebit"
                Dim txtCredit As TextBox = DirectCast(gvList.Rows(txtRow.Text).FindControl("txtCredit"), TextBox)
                txtCredit.Focus()
            Case "txtCredit"
                Dim txtRemarks As TextBox = DirectCast(gvList.Rows(txtRow.Text).FindControl("txtRemarks"), TextBox)
                txtRemarks.Focus()
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Edits are stored first so that the rebind after deleting keeps changes made on the other
    ''' rows.
    ''' </summary>
    Protected Sub OnRowDeleting(sender As Object, e As GridViewDeleteEventArgs)
        StoreGridData()
        Dim rowIndex As Integer = Convert.ToInt32(e.RowIndex)

        Dim dt As DataTable = TryCast(Me.ViewState("dt"), DataTable)
        ' e.RowIndex is a grid position, so it is used directly as an index into "dt". This
        ' depends on the grid rows and the table rows being in the same order.
        dt.Rows(rowIndex).Delete()
        Me.ViewState("dt") = dt
        BindGrid()
    End Sub

    ''' <summary>
    ''' Copies each grid row's inputs into the row at the same position in the ViewState table "dt".
    ''' Row c of the table is assumed to match the c-th grid row. Values are written as the text
    ''' shown, after formatting, and the tax code comes from the dropdown's selected value.
    ''' </summary>
    Public Sub StoreGridData()
        Dim c As Integer = 0
        Dim dt As DataTable = TryCast(Me.ViewState("dt"), DataTable)
        For Each row As GridViewRow In gvList.Rows
            Dim txtDebitFC As TextBox = DirectCast(row.FindControl("txtDebitFC"), TextBox)
            Dim txtCreditFC As TextBox = DirectCast(row.FindControl("txtCreditFC"), TextBox)
            Dim txtDebit As TextBox = DirectCast(row.FindControl("txtDebit"), TextBox)
            Dim txtCredit As TextBox = DirectCast(row.FindControl("txtCredit"), TextBox)
            Dim txtDebitSC As TextBox = DirectCast(row.FindControl("txtDebitSC"), TextBox)
            Dim txtCreditSC As TextBox = DirectCast(row.FindControl("txtCreditSC"), TextBox)

            Dim txtlremarks As TextBox = DirectCast(row.FindControl("txtRemarks"), TextBox)
            Dim txtRef1 As TextBox = DirectCast(row.FindControl("txtRef1"), TextBox)
            Dim txtRef2 As TextBox = DirectCast(row.FindControl("txtRef2"), TextBox)
            Dim txtRef3 As TextBox = DirectCast(row.FindControl("txtRef3"), TextBox)

            Dim cboGvTaxCode As DropDownList = DirectCast(row.FindControl("cboGvTaxCode"), DropDownList)
            Dim txtTaxAmount As TextBox = DirectCast(row.FindControl("txtTaxAmount"), TextBox)
            Dim txtBaseAmount As TextBox = DirectCast(row.FindControl("txtBaseAmount"), TextBox)
            Dim txtOcrCode As TextBox = DirectCast(row.FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = DirectCast(row.FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = DirectCast(row.FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = DirectCast(row.FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = DirectCast(row.FindControl("txtOcrCode5"), TextBox)

            ' c moves forward once per grid row, so a table with fewer rows than the grid would
            ' run past its end here.
            dt.Rows(c)("DebitFC") = txtDebitFC.Text
            dt.Rows(c)("CreditFC") = txtCreditFC.Text
            dt.Rows(c)("Debit") = txtDebit.Text
            dt.Rows(c)("Credit") = txtCredit.Text
            dt.Rows(c)("DebitSC") = txtDebitSC.Text
            dt.Rows(c)("CreditSC") = txtCreditSC.Text

            dt.Rows(c)("remarks") = txtlremarks.Text
            dt.Rows(c)("Ref1") = txtRef1.Text
            dt.Rows(c)("Ref2") = txtRef2.Text
            dt.Rows(c)("Ref3") = txtRef3.Text

            dt.Rows(c)("taxcode") = cboGvTaxCode.SelectedValue
            dt.Rows(c)("taxAmount") = txtTaxAmount.Text
            dt.Rows(c)("baseAmount") = txtBaseAmount.Text
            dt.Rows(c)("ocrCode") = txtOcrCode.Text
            dt.Rows(c)("ocrCode2") = txtOcrCode2.Text
            dt.Rows(c)("ocrCode3") = txtOcrCode3.Text
            dt.Rows(c)("ocrCode4") = txtOcrCode4.Text
            dt.Rows(c)("ocrCode5") = txtOcrCode5.Text


            'add udf row entry
            Dim oDTUDF As New DataTable
            Dim oBP As New BasePage
            Dim sSQL As String = ""
            sSQL = "Select tableID, " &
                   "       fieldID, " &
                   "       aliasID, " &
                   "       descr, " &
                   "       datatype, " &
                   "       structureType, " &
                   "       typeSize, " &
                   "       validationType, " &
                   "       isActive, " &
                   "       notNull from OUDF Where isActive = 1 " &
                   "   and tableID = 'JEL' "
            ' The field list is queried once per grid row, the same query used in RowCreated.
            oDTUDF = oBP.GetSQLQuery(sSQL, Session("dbName"))
            For Each dr In oDTUDF.Rows
                Dim validationType = dr("validationType")
                If validationType = "N" Then
                    ' Only boxes that RowCreated actually placed in this row are copied. Their
                    ' text goes to the matching "U_" plus aliasID column.
                    Dim txtValue As TextBox = DirectCast(row.FindControl("txt" & dr("aliasID")), TextBox)
                    If txtValue IsNot Nothing Then
                        Dim p = txtValue.Text
                        dt.Rows(c)("U_" & dr("aliasID")) = p
                    End If
                ElseIf validationType = "V" Then

                End If
            Next

            c = c + 1
        Next
    End Sub
    ''' <summary>
    ''' Returns False and sets mMessage to a prompt naming the dimension's description when an
    ''' active dimension column has an empty code box in gvRow. Returns True otherwise.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim oDt As New DataTable
        Dim oBP As New BasePage
        Dim sSQL As String = ""
        Dim cDim1 As String = ""
        Dim cDim2 As String = ""
        Dim cDim3 As String = ""
        Dim cDim4 As String = ""
        Dim cDim5 As String = ""

        Dim cDimDesc1 As String = ""
        Dim cDimDesc2 As String = ""
        Dim cDimDesc3 As String = ""
        Dim cDimDesc4 As String = ""
        Dim cDimDesc5 As String = ""

        Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' ifnull gives a missing dimActive the value 0 and a missing DimDesc an empty string, so
        ' the string variables below always receive a value.
        sSQL = "Select dimName, " &
               "      ifnull(dimActive,0) as dimActive, " &
               "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
        oDt = oBP.GetSQLQuery(sSQL, Session("dbName"))
        ' Rows are matched by the exact names "Dimension 1" through "Dimension 5". Any other name
        ' is ignored and leaves that slot's active flag empty, which never equals "1".
        For Each dr In oDt.Rows
            Select Case dr("dimName")
                Case Is = "Dimension 1"
                    cDim1 = dr("dimActive")
                    cDimDesc1 = dr("DimDesc")
                Case Is = "Dimension 2"
                    cDim2 = dr("dimActive")
                    cDimDesc2 = dr("DimDesc")
                Case Is = "Dimension 3"
                    cDim3 = dr("dimActive")
                    cDimDesc3 = dr("DimDesc")
                Case Is = "Dimension 4"
                    cDim4 = dr("dimActive")
                    cDimDesc4 = dr("DimDesc")
                Case Is = "Dimension 5"
                    cDim5 = dr("dimActive")
                    cDimDesc5 = dr("DimDesc")
                Case Else
            End Select
        Next

        ' Exit For ends this loop after its first pass, and the checks read the boxes found in
        ' gvRow. If gv has no rows, nothing is checked and the function returns True.
        For Each row As GridViewRow In gv.Rows
            For x = 0 To gv.Columns.Count - 1
                ' Only columns whose header text is a dimension name are checked, in column order.
                ' The first blank one ends the function.
                Select Case gv.Columns(x).HeaderText
                    Case Is = "Dimension 1"
                        ' For example, with dimActive 1 and a description of "Department", a blank
                        ' or all-space txtOcrCode gives the message "Kindly choose an entry for
                        ' Department."
                        If cDim1 = "1" Then
                            If Trim(txtOcrCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & cDimDesc1 & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case Is = "Dimension 2"
                        If cDim2 = "1" Then
                            If Trim(txtOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & cDimDesc2 & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case Is = "Dimension 3"
                        If cDim3 = "1" Then
                            If Trim(txtOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & cDimDesc3 & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case Is = "Dimension 4"
                        If cDim4 = "1" Then
                            If Trim(txtOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & cDimDesc4 & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case Is = "Dimension 5"
                        If cDim5 = "1" Then
                            If Trim(txtOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & cDimDesc5 & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                End Select
            Next
            Exit For
        Next

        ValidateDimension = True
    End Function
End Class
