' Handles the down-payment, payment-schedule, dimension-lookup and print-menu parts of the layaway
' page, all keyed by the session values transNo, stat, usercd and dbName. PopulateDP fills gridDP,
' OnRowDPDataBound then ticks and locks each row from the invoiceDP links, and btnApplyDp_Click
' writes the ticked rows back as inserts, updates or deletes before summing them into
' txtDownPayment. Until an invoice has a transaction number, its down-payment links are stored
' with an empty invTransNo and told apart by the adding user. PopulateSchedule and GetPrintLayout
' read schedule rows and active report layouts for the current transaction, and the dimension
' picker copies a chosen code into a gvList row.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Drawing
Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.Services
Imports System.Web.Script.Services
Imports BeldeTix.clsMain
Imports Newtonsoft.Json


Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If


#Region "DimensionList"

    ''' <summary>
    ''' The selected dimension row carries three things: the code in its first cell, which of the
    ''' five OcrCode boxes to fill (lblGvDimcoded) and the index of the target gvList row
    ''' (lblGvRow).
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim dimCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim dimCoded As Label = CType(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblGvRow As Label = CType(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' lblGvRow.Text is converted implicitly to the row index, so it must hold a valid index
        ' into gvList's current rows.
        Dim row As GridViewRow = gvList.Rows(lblGvRow.Text)


        Dim txtOcrCode As TextBox = CType(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = CType(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = CType(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = CType(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = CType(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared with the integers 1 to 5; for example "3" writes the code
        ' into txtOcrCode3, and any other value leaves all five boxes unchanged.
        Select Case dimCoded.Text
            Case 1
                txtOcrCode.Text = dimCode
            Case 2
                txtOcrCode2.Text = dimCode
            Case 3
                txtOcrCode3.Text = dimCode
            Case 4
                txtOcrCode4.Text = dimCode
            Case 5
                txtOcrCode5.Text = dimCode
        End Select

        ' Unbinding and hiding the lookup grid after a pick means the next search starts from an
        ' empty list.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()

        gvDimensionList.Visible = False

        ' The client-side HideSearchDimension call closes the dimension search popup once the code
        ' has been copied.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)

    End Sub


#End Region

#Region "Down Payment"

    ''' <summary>
    ''' Fills gvInvoiceSchedule with the invoice's installments in the order they were added, with
    ''' dates as month/day/year and amounts as two-decimal text. With no transNo in session nothing
    ''' is queried and the grid keeps whatever it was last bound to.
    ''' </summary>
    Public Sub PopulateSchedule()

        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim sqlStr As String = ""

        If Session("transNo") <> "" Then
            sqlStr = "select sched," &
                   "        date_format(dueDate, '%m/%d/%Y') as dueDate," &
                   "        format(amountDue, 2) as amountDue," &
                   "        format(amountPaid, 2) as amountPaid," &
                   "        format(amountBalance, 2) as amountBalance " &
                   "From invoiceschedule where transno='" & SqlText(Session("transNo")) & "' " &
                   "Order by dtAdded  "

            dt = obj.GetSQLQuery(sqlStr, Session("dbName"))

            gvInvoiceSchedule.DataSource = dt
            gvInvoiceSchedule.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Chooses what gridDP lists from the invoice status. Every branch returns the same column
    ''' names, so the grid and OnRowDPDataBound can read the transaction number from cell 1 and the
    ''' DP amount from cell 2.
    ''' </summary>
    Public Sub PopulateDP()
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim sqlStr As String = ""

        ' An Open invoice shows only down payments already linked to it, with each down payment's
        ' total due as the amount.
        If Session("stat") = "Open" Then
            sqlStr = "select a.dpTransNo as transNo," &
                         "        format(d.totalPaymentDue, 2) as dpAmount," &
                         "        format(ifNull(a.appliedDP, 0), 2) as appliedDP " &
                         "from invoiceDP a " &
                         "Left Join ardownpaymentinvoiceh d on d.transNo=a.dpTransNo " &
                         "where a.invTransNo='" & SqlText(Session("transNo")) & "' "
        Else
            ' For any other status the customer's down payments that still have a remaining
            ' balance above zero are listed, joined to this user's links; where no link exists the
            ' applied amount defaults to the down payment's total due.
            If Trim(Session("transNo")) <> "" Then
                'for closed invoice
                sqlStr = "select d.transNo," &
                         "        format(d.remainingDP, 2) as dpAmount," &
                         "        format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP " &
                         "from ardownpaymentinvoiceh d " &
                         "Left Join invoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='" & SqlText(Session("transNo")) & "' and a.addedByuser='" & SqlText(Session("usercd")) & "' " &
                         "where customercode='" & SqlText(Trim(txtCustomerCode.Text)) & "' " &
                         "   and ifnull(remainingDP,0) > 0 "
            Else
                ' With no transaction number yet, the join matches the draft links stored with an
                ' empty invTransNo by this user.
                sqlStr = "select d.transNo," &
                         "        format(d.remainingDP, 2) as dpAmount," &
                         "        format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP " &
                         "from ardownpaymentinvoiceh d " &
                         "Left Join invoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='' and a.addedByuser='" & SqlText(Session("usercd")) & "' " &
                         "where customercode='" & SqlText(Trim(txtCustomerCode.Text)) & "' " &
                         "   and ifnull(remainingDP,0) > 0 "
            End If
        End If

        dt = obj.GetSQLQuery(sqlStr, Session("dbName"))

        gridDP.DataSource = dt
        gridDP.DataBind()

    End Sub

    ''' <summary>
    ''' Runs for each gridDP row while PopulateDP binds. A row's checkbox is ticked exactly when an
    ''' invoiceDP link already exists for it, found with the same lookup that btnApplyDp_Click uses
    ''' to choose between insert and update.
    ''' </summary>
    Protected Sub OnRowDPDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim sqlStr As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim cb As CheckBox = CType(e.Row.FindControl("chkDPRow"), CheckBox)
            Dim dpTransNo As String = e.Row.Cells(1).Text
            Dim dpAmount As String = e.Row.Cells(2).Text
            Dim txtDPPrice As TextBox = CType(e.Row.FindControl("txtDPPrice"), TextBox)
            Dim lblDPPrice As Label = CType(e.Row.FindControl("lblDPPrice"), Label)

            Dim dtChecker As New DataTable
            ' Saved invoices match on invTransNo alone; drafts match on an empty invTransNo plus
            ' addedByUser, so two users' drafts for the same down payment stay apart.
            If Trim(Session("transNo")) <> "" Then
                sqlStr = "select invTransNo," &
                         "        dpTransNo," &
                         "        appliedDP " &
                         "from invoiceDP " &
                         "where invTransNo='" & SqlText(Session("transNo")) & "' " &
                         "   and dpTransNo='" & SqlText(Trim(dpTransNo)) & "' "
            Else
                sqlStr = "select invTransNo," &
                         "        dpTransNo," &
                         "        appliedDP " &
                         "from invoiceDP " &
                         "where invTransNo=''    and dpTransNo='" & SqlText(Trim(dpTransNo)) & "'    and addedByUser = '" & SqlText(Session("usercd")) & "'"
            End If
            dtChecker = obj.GetSQLQuery(sqlStr, Session("dbName"))
            If dtChecker.Rows.Count = 0 Then
                cb.Checked = False
            Else
                cb.Checked = True
            End If

            'end for check checked or uncheced
            If Session("stat") = "Open" Or Session("stat") = "Closed" Then
                ' Open and Closed invoices make the selection read-only and hide the apply button;
                ' every data row sets the same visibility, since it depends only on stat.
                cb.Enabled = False
                txtDPPrice.Enabled = False
                btnApplyDp.Visible = False
            Else
                cb.Enabled = True
                txtDPPrice.Enabled = True
                btnApplyDp.Visible = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Saves the down-payment selection row by row and recomputes the down-payment total. Each
    ''' row's existing link decides the action: ticked with no link inserts, ticked with a link
    ''' updates, unticked with a link deletes, and unticked with no link does nothing.
    ''' </summary>
    Protected Sub btnApplyDp_Click(sender As Object, e As EventArgs) Handles btnApplyDp.Click
        Dim sqlStr As String = ""
        Dim obj As New BasePage
        Dim dt As New DataTable
        Dim totalDP As Double = 0

        For Each row As GridViewRow In gridDP.Rows
            Dim cb As CheckBox = CType(row.FindControl("chkDPRow"), CheckBox)
            Dim dpTransNo As String = row.Cells(1).Text
            Dim dpAmount As String = row.Cells(2).Text
            Dim txtDPPrice As TextBox = CType(row.FindControl("txtDPPrice"), TextBox)
            Dim lblDPPrice As Label = CType(row.FindControl("lblDPPrice"), Label)
            ' Only ticked rows are validated. The applied amount may equal the row's DP amount but
            ' not exceed it: with a DP amount of 500, an entry of 500 passes and 500.01 stops the
            ' save with an alert.
            If cb.Checked Then
                If Not IsNumeric(txtDPPrice.Text) Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();AlertMessage('Please enter a valid Amount','Invalid entry')", True)
                    ' Returning here skips ComputeTotalPaymentDue and leaves txtDownPayment at its
                    ' previous value.
                    Return
                End If
                If CDbl(dpAmount) < CDbl(txtDPPrice.Text) Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();AlertMessage('Please enter an amount not greater than the DP amount','Invalid entry')", True)
                    Return
                End If
            End If


            Dim dtChecker As New DataTable
            ' Same link lookup as OnRowDPDataBound, so what the grid showed as ticked matches the
            ' record updated or deleted here.
            If Trim(Session("transNo")) <> "" Then
                sqlStr = "select invTransNo," &
                     "        dpTransNo," &
                     "        appliedDP " &
                     "from invoiceDP " &
                     "where invTransNo='" & SqlText(Session("transNo")) & "' " &
                     "   and dpTransNo='" & SqlText(Trim(dpTransNo)) & "' "
            Else
                'new invoice and no transno yet
                sqlStr = "select invTransNo," &
                     "        dpTransNo," &
                     "        appliedDP " &
                     "from invoiceDP " &
                     "where invTransNo=''" &
                     "    and dpTransNo='" & SqlText(Trim(dpTransNo)) & "'" &
                     "    and addedByUser = '" & SqlText(Session("usercd")) & "'"
            End If
            dtChecker = obj.GetSQLQuery(sqlStr, Session("dbName"))
            'end for check for record update or insert
            If dtChecker.Rows.Count = 0 Then
                ' For a draft, Session("transNo") is empty, so the inserted link gets an empty
                ' invTransNo, which is what the draft lookups search for.
                If cb.Checked = True Then
                    'insert
                    sqlStr = "insert into invoiceDP (" &
                                     "   invtransno,    dptransNo,    dtadded,    addedByUser,    appliedDP " &
                                     ") values (" &
                                     "   '" & SqlText(Session("transNo")) & "', " &
                                     "   '" & SqlText(dpTransNo) & "', " &
                                     "   now(), " &
                                     "   '" & SqlText(Session("usercd")) & "', " &
                                     "   '" & CDbl(txtDPPrice.Text) & "' " &
                                     ")"
                    obj.RunSQL(sqlStr, Session("dbName"))
                    ' Only rows that are inserted or updated add to totalDP; deleted and skipped
                    ' rows add nothing.
                    totalDP = totalDP + CDbl(txtDPPrice.Text)

                End If
            Else
                'update
                If cb.Checked = True Then
                    ' The WHERE clause follows the same saved-or-draft split as the lookup, so it
                    ' touches only the link that was found.
                    If Trim(Session("transNo")) <> "" Then
                        'update
                        sqlStr = "Update invoiceDP set   " &
                                     " invtransno = '" & SqlText(Session("transNo")) & "', " &
                                     "   dptransNo = '" & SqlText(dpTransNo) & "', " &
                                     "   appliedDP = '" & CDbl(txtDPPrice.Text) & "'" &
                                     "where invTransNo='" & SqlText(Session("transNo")) & "' " &
                                     "   and dpTransNo='" & SqlText(Trim(dpTransNo)) & "' "

                    Else
                        'new record and no trans no yet
                        sqlStr = "Update invoiceDP set   " &
                                     " invtransno = '" & SqlText(Session("transNo")) & "', " &
                                     "   dptransNo = '" & SqlText(dpTransNo) & "', " &
                                     "   appliedDP = '" & CDbl(txtDPPrice.Text) & "'" &
                                     "where invTransNo='' " &
                                     "   and dpTransNo='" & SqlText(Trim(dpTransNo)) & "' " &
                                     "   and addedByUser = '" & SqlText(Session("usercd")) & "'"
                    End If
                    obj.RunSQL(sqlStr, Session("dbName"))
                    totalDP = totalDP + CDbl(txtDPPrice.Text)

                Else
                    'delete
                    If Trim(Session("transNo")) <> "" Then
                        sqlStr = "Delete from invoiceDP where invTransNo='" & SqlText(Session("transNo")) & "' " &
                             "   and dpTransNo='" & SqlText(Trim(dpTransNo)) & "' "
                    Else
                        'new record and no trans no yet
                        sqlStr = "Delete from invoiceDP where invTransNo=''" &
                             "    and dpTransNo='" & SqlText(Trim(dpTransNo)) & "'" &
                             "    and addedByUser = '" & SqlText(Session("usercd")) & "'"
                    End If
                    obj.RunSQL(sqlStr, Session("dbName"))
                End If
            End If

        Next

        ' Example: ticked rows applying 1000 and 250.5 give totalDP 1250.5, formatted here to two
        ' decimals.
        txtDownPayment.Text = FormatNumber(totalDP, 2)

        ComputeTotalPaymentDue()
        ' The popup is closed only after every row has been written; the validation paths close it
        ' too before showing their alerts.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();", True)

    End Sub

#End Region

#Region "PrintOut"
    ''' <summary>
    ''' Rebuilds the print dropdown from the active layouts for the layaway module and the current
    ''' document type. Clearing ulPrint first keeps repeated calls from stacking duplicate entries.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim obj As New BasePage
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Dim htmlString As String = ""

        ulPrint.Controls.Clear()

        ' docType is matched against only the first character of the selected document type, so a
        ' selected value "AB" matches layouts whose docType is "A".
        sqlStr = "SELECT layoutID, " &
                 "        layoutName " &
                 "FROM RPTLOUT " &
                 "Where isActive=1 " &
                 "     and moduleID = '" & Modules.Layaway & "' " &
                 "     and docType = '" & SqlText(Mid(cboDocType.SelectedValue, 1, 1)) & "' "
        dt = obj.GetSQLQuery(sqlStr, Session("dbName"))

        For Each row In dt.Rows
            ' Each entry opens PrintReportForm in a new window with the module (m), layout ID (l)
            ' and current transaction number (t) as query values, and returns false so the href is
            ' not followed.
            htmlString = "<li style='padding-6'>" &
                                "        <a class='dropdown-item' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & Modules.Layaway & "&l=" & row("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " &
                                "         <div class='dropdown-message small'>" & row("layoutName") & "</div> " &
                                "       </a> " &
                                "       <div class='dropdown-divider'></div>  " &
                                " </li> "
            ulPrint.Controls.Add(New LiteralControl(htmlString))

        Next

    End Sub
#End Region

    ''' <summary>
    ''' Builds the header and line user-defined field controls during the panel's Init, the stage
    ''' where dynamically added controls must exist so ASP.NET can restore their posted values;
    ''' without a database name in session nothing is built.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub

End Class
