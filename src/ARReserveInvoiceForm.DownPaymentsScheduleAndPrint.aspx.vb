Imports QCore
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

#Region "Master Data"

#End Region

#Region "Dimension"

    ''' <summary>
    ''' Takes the chosen dimension code from cell 0. Two labels in cell 2 supply the dimension
    ''' number and the index of the target row in gvList. The code is written into that row's
    ''' matching OcrCode box, then the picker grid is emptied and hidden.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim dimcode As String = gvDimensionList.SelectedRow.Cells(0).Text

        Dim LblDimCode As Label

        LblDimCode = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim LblRow As Label
        LblRow = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' lblGvRow holds a zero-based index into gvList.Rows, converted from its text.
        Dim row As GridViewRow = gvList.Rows(LblRow.Text)


        Dim TxtOCRCode As TextBox

        Dim TxtOCRCode2 As TextBox

        Dim TxtOCRCode3 As TextBox

        Dim TxtOCRCode4 As TextBox

        Dim TxtOCRCode5 As TextBox


        TxtOCRCode = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)


        TxtOCRCode2 = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)


        TxtOCRCode3 = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)


        TxtOCRCode4 = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)

        TxtOCRCode5 = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared with integers after VB conversion. For example, "3" fills
        ' txtOcrCode3. A value outside 1 to 5 changes no box.
        Select Case LblDimCode.Text
            Case 1
                TxtOCRCode.Text = dimcode
            Case 2
                TxtOCRCode2.Text = dimcode
            Case 3
                TxtOCRCode3.Text = dimcode
            Case 4
                TxtOCRCode4.Text = dimcode
            Case 5
                TxtOCRCode5.Text = dimcode
        End Select
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub
#End Region

    ''' <summary>
    ''' Binds the payment schedule of the saved document in the order rows were added. MySQL
    ''' format() gives two decimals with thousands separators, so 1234.5 shows as "1,234.50".
    ''' Nothing is bound while transNo is empty.
    ''' </summary>
    Public Sub PopulateSchedule()
        Dim dtHeader As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        If Session("transNo") <> "" Then
            strSQL = "select sched," & _
                     "       date_format(dueDate, '%m/%d/%Y') as dueDate," & _
                     "       format(amountDue, 2) as amountDue," & _
                     "       format(amountPaid, 2) as amountPaid," & _
                     "       format(amountBalance, 2) as amountBalance" & _
                     "       From invoiceschedule where transno='" & Session("transNo") & "' " & _
                     "Order by dtAdded  "
            dtHeader = bp.GetSQLQuery(strSQL, Session("dbName"))
            gvInvoiceSchedule.DataSource = dtHeader
            gvInvoiceSchedule.DataBind()
        End If

    End Sub
#Region "DP"

    ''' <summary>
    ''' Fills gridDP in one of three ways. An Open document shows only the down payments already
    ''' applied to it, against each down-payment invoice's total. Any other saved document lists all
    ''' of the customer's down-payment invoices with a remaining balance. An unsaved document does
    ''' the same, but matches link rows whose invTransNo is empty.
    ''' </summary>
    Public Sub PopulateDP()
        Dim dtHeader As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        If Session("stat") = "Open" Then
            strSQL = "select a.dpTransNo as transNo," & _
                     "       format(d.totalPaymentDue, 2) as dpAmount," & _
                     "       format(ifNull(a.appliedDP, 0), 2) as appliedDP from invoiceDP a" & _
                     " Left Join ardownpaymentinvoiceh d on d.transNo=a.dpTransNo" & _
                     " where a.invTransNo='" & Session("transNo") & "' "
        ElseIf Trim(Session("transNo")) <> "" Then
            strSQL = "select d.transNo," & _
                     "       format(d.remainingDP, 2) as dpAmount," & _
                     "       format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP from ardownpaymentinvoiceh d" & _
                     " Left Join invoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='" & Session("transNo") & "' and a.addedByuser='" & Session("usercd") & "' " & _
                     "where customercode='" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' " & _
                     "   and ifnull(remainingDP,0) > 0 "
        Else
            strSQL = "select d.transNo," & _
                     "       format(d.remainingDP, 2) as dpAmount," & _
                     "       format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP from ardownpaymentinvoiceh d" & _
                     " Left Join invoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='' and a.addedByuser='" & Session("usercd") & "' " & _
                     "where customercode='" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' " & _
                     "   and ifnull(remainingDP,0) > 0 "
        End If

        dtHeader = bp.GetSQLQuery(strSQL, Session("dbName"))
        gridDP.DataSource = dtHeader
        gridDP.DataBind()
    End Sub

    ''' <summary>
    ''' For each data row, the checkbox is ticked when an invoiceDP link already exists for this
    ''' document, or for this user's unsaved document. Cell 1 holds the down-payment transNo and
    ''' cell 2 the remaining amount.
    ''' </summary>
    Protected Sub OnRowDPDataBound(sender As Object, e As GridViewRowEventArgs)

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then


            Dim chkRowDP As CheckBox = DirectCast(e.Row.FindControl("chkDPRow"), CheckBox)
            Dim transNo As String = MySqlHelper.EscapeString(e.Row.Cells(1).Text)
            Dim remainingDP As String = e.Row.Cells(2).Text
            Dim txtDpAmount As TextBox = DirectCast(e.Row.FindControl("txtDPPrice"), TextBox)
            Dim raDpMount As Label = DirectCast(e.Row.FindControl("lblDPPrice"), Label)


            Dim dtSO As New DataTable

            If Trim(Session("transNo")) <> "" Then
                strSQL = "select invTransNo," & _
                         "       dpTransNo," & _
                         "       appliedDP from invoiceDP where invTransNo='" & Session("transNo") & "' " & _
                         "   and dpTransNo='" & Trim(transNo) & "' "
            Else
                strSQL = "select invTransNo," & _
                        "       dpTransNo," & _
                        "       appliedDP from invoiceDP where invTransNo=''" & _
                        "   and dpTransNo='" & Trim(transNo) & "'" & _
                        "   and addedByUser = '" & Session("usercd") & "'"
            End If
            dtSO = bp.GetSQLQuery(strSQL, Session("dbName"))

            If dtSO.Rows.Count = 0 Then
                chkRowDP.Checked = False
            Else
                chkRowDP.Checked = True

            End If

            'disable if Closed or Open
            If Session("stat") = "Open" Or Session("stat") = "Closed" Then
                chkRowDP.Enabled = False
                txtDpAmount.Enabled = False
                btnApplyDp.Visible = False
            Else
                chkRowDP.Enabled = True
                txtDpAmount.Enabled = True
                btnApplyDp.Visible = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Works in two passes over gridDP. The first pass checks every ticked row before anything is
    ''' written, so one bad amount leaves invoiceDP unchanged.
    ''' </summary>
    Protected Sub btnApplyDp_Click(sender As Object, e As EventArgs) Handles btnApplyDp.Click
        Dim strSQL As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim dpTotal As Double = 0

        Dim row As GridViewRow
        Dim chkRowDP As CheckBox
        Dim transNo As String
        Dim remainingDP As String
        Dim txtDpAmount As TextBox
        Dim raDpMount As Label

        For Each row In gridDP.Rows
            chkRowDP = DirectCast(row.FindControl("chkDPRow"), CheckBox)
            remainingDP = row.Cells(2).Text
            txtDpAmount = DirectCast(row.FindControl("txtDPPrice"), TextBox)
            If chkRowDP.Checked = True Then
                If Not IsNumeric(txtDpAmount.Text) Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();AlertMessage('Please enter a valid Amount','Invalid entry')", True)
                    Exit Sub
                End If

                ' The text amount is converted for the comparison. An amount equal to the
                ' remaining DP is allowed, and anything above it is rejected.
                If CDbl(remainingDP) < txtDpAmount.Text Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();AlertMessage('Please enter an amount not greater than the DP amount','Invalid entry')", True)
                    Exit Sub
                End If
            End If
        Next

        ' Second pass. A ticked row with no link is inserted, a ticked row with a link is updated,
        ' and an unticked row with a link is deleted. An unticked row with no link is left alone.
        ' For example, ticked amounts of 500 and 250 give txtDownPayment "750.00".
        For Each row In gridDP.Rows

            chkRowDP = DirectCast(row.FindControl("chkDPRow"), CheckBox)
            transNo = MySqlHelper.EscapeString(row.Cells(1).Text)
            txtDpAmount = DirectCast(row.FindControl("txtDPPrice"), TextBox)
            raDpMount = DirectCast(row.FindControl("lblDPPrice"), Label)

            Dim dtSO As New DataTable
            If Trim(Session("transNo")) <> "" Then
                strSQL = "select invTransNo," & _
                         "       dpTransNo," & _
                         "       appliedDP from invoiceDP where invTransNo='" & Session("transNo") & "' " & _
                         "   and dpTransNo='" & Trim(transNo) & "' "
            Else
                strSQL = "select invTransNo," & _
                        "       dpTransNo," & _
                        "       appliedDP from invoiceDP where invTransNo=''" & _
                        "   and dpTransNo='" & Trim(transNo) & "'" & _
                        "   and addedByUser = '" & Session("usercd") & "'"
            End If

            dtSO = bp.GetSQLQuery(strSQL, Session("dbName"))

            If dtSO.Rows.Count = 0 Then
                If chkRowDP.Checked = True Then
                    ' For an unsaved document, Session("transNo") is empty. The row is then stored
                    ' with an empty invTransNo, which is what the no-transNo lookups above match.
                    strSQL = "insert into invoiceDP (" & _
                             "   invtransno," & _
                             "    dptransNo," & _
                             "    dtadded," & _
                             "    addedByUser," & _
                             "    appliedDP" & _
                             " ) values (" & _
                             "   '" & Session("transNo") & "', " & _
                             "   '" & transNo & "', " & _
                             "   now(), " & _
                             "   '" & Session("usercd") & "', " & _
                             "   '" & CDbl(txtDpAmount.Text) & "' " & _
                             ")"
                    bp.RunSQL(strSQL, Session("dbName"))
                    dpTotal += CDbl(txtDpAmount.Text)
                End If
            Else
                If chkRowDP.Checked = True Then
                    'update again
                    If Trim(Session("transNo")) <> "" Then
                        strSQL = "Update invoiceDP set" & _
                                     "   invtransno = '" & Session("transNo") & "', " & _
                                     "   dptransNo = '" & transNo & "', " & _
                                     "   appliedDP = '" & CDbl(txtDpAmount.Text) & "'" & _
                                     "where invTransNo='" & Session("transNo") & "' " & _
                                     "   and dpTransNo='" & Trim(transNo) & "' "
                    Else
                        strSQL = "Update invoiceDP set" & _
                                    "   invtransno = '" & Session("transNo") & "', " & _
                                    "   dptransNo = '" & transNo & "', " & _
                                    "   appliedDP = '" & CDbl(txtDpAmount.Text) & "'" & _
                                    "where invTransNo='' " & _
                                    "   and dpTransNo='" & Trim(transNo) & "' " & _
                                    "   and addedByUser = '" & Session("usercd") & "'"
                    End If
                    bp.RunSQL(strSQL, Session("dbName"))
                    dpTotal += CDbl(txtDpAmount.Text)
                Else
                    If Trim(Session("transNo")) <> "" Then
                        strSQL = "Delete from invoiceDP where invTransNo='" & Session("transNo") & "' " & _
                                     "   and dpTransNo='" & Trim(transNo) & "' "
                    Else
                        strSQL = "Delete from invoiceDP where invTransNo=''" & _
                                    "   and dpTransNo='" & Trim(transNo) & "'" & _
                                    "   and addedByUser = '" & Session("usercd") & "'"
                    End If
                    bp.RunSQL(strSQL, Session("dbName"))
                End If
            End If

        Next

        txtDownPayment.Text = FormatNumber(dpTotal, 2)

        ' The header total is recomputed from the new down-payment sum before the popup closes.
        ComputeTotalPaymentDue()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();", True)
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds the print dropdown with one link for each active layout whose module is 58 and
    ''' whose docType equals the first character of the selected document type. Each link opens
    ''' PrintReportForm in a new window with the module, layout ID and current transNo as query
    ''' parameters.
    ''' </summary>
    Sub GetPrintLayout()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim pass As String = ""

        ulPrint.Controls.Clear()

        strSQL = "SELECT layoutID," & _
                 "        layoutName" & _
                 " FROM RPTLOUT" & _
                 " Where isActive=1" & _
                 "      and moduleID = '" & CInt(58) & "'" & _
                 "      and docType = '" & Mid(cboDocType.SelectedValue, 1, 1) & "' "

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        For Each dr In dt.Rows
            pass = "<li style='padding-6'> " & _
                    "       <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & CInt(58) & "&l=" & dr("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " & _
                    "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " & _
                    "       </a> " & _
                    "       <div class='dropdown-divider'></div>  " & _
                    " </li> "
            ulPrint.Controls.Add(New LiteralControl(pass))
        Next
    End Sub


    ''' <summary>
    ''' The user-defined field controls are created during the panel's Init, before view state and
    ''' posted values load, so their values survive postbacks. They are created only when a database
    ''' name is in session.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub


End Class
