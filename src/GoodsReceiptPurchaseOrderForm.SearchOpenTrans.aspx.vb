Imports System.Web.Services
Imports QCore.WebCore
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the copy-from grid with the open source documents of the vendor in txtVendorCode whose
    ''' number contains mTransNo. fromTable is upper-cased, so the mixed-case captions that
    ''' btnSearchTransNo_Click passes from spanCopy still match the two cases.
    ''' </summary>
    Sub SearchOpenTrans(ByVal mTransNo As String, ByVal fromTable As String)
        ' Starts as an empty table, so an unrecognised fromTable binds an empty grid instead of
        ' failing.
        Dim data As New DataTable
        Dim sql As String
        Dim vBasePage As New BasePage
        sql = ""
        Select Case UCase(fromTable)
            Case "PURCHASE ORDER"
                ' customerName is not read from the table; it echoes txtVendorName into every row.
                ' Each backslash in the search text becomes four because MySQL unescapes once for
                ' the string literal and again for the LIKE pattern. Newest documents come first.
                sql = "select transNo, " & _
                    "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                    "       ifnull(PurchaseOrderReference,'') as refno, " & _
                    "       '" & Replace(Replace(txtVendorName.Text, "\", "\\"), "'", "''") & "' as customerName, " & _
                    "       ifnull(`addedByUser`,'') as `addedByUser` " & _
                    "From purchaseorderh  " & _
                    "where vendorCode = '" & Replace(Replace(txtVendorCode.Text, "\", "\\"), "'", "''") & "' " & _
                    "   and `status` = 'Open' " & _
                    "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' " & _
                    "Order by purchaseorderh.transDate desc, transNo desc"
                data = vBasePage.GetSQLQuery(sql, Session("dbName"))
            Case "A/P RESERVE INVOICE"
                ' With this session flag set to "Y", only fully paid reserve invoices (status Paid
                ' and zero balance) are offered; otherwise only open ones are.
                If Session("Q_GRPOPaidOnly") = "Y" Then
                    sql = "select transNo, " & _
                       "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                       "       ifnull(vendorRefno,'') as refno, " & _
                       "       '" & Replace(Replace(txtVendorName.Text, "\", "\\"), "'", "''") & "' as customerName, " & _
                       "       ifnull(`addedByUser`,'') as `addedByUser` " & _
                       "From apinvoiceh  " & _
                       "where vendorCode = '" & Replace(Replace(txtVendorCode.Text, "\", "\\"), "'", "''") & "' " & _
                       "   and (`status` = 'Paid' and amountbalance = 0) " & _
                       "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' " & _
                       "Order by apinvoiceh.transDate desc, transNo desc"
                Else
                    ' This branch differs from the paid-only query only in its status filter.
                    sql = "select transNo, " & _
                         "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                         "       ifnull(vendorRefno,'') as refno, " & _
                         "       '" & Replace(Replace(txtVendorName.Text, "\", "\\"), "'", "''") & "' as customerName, " & _
                         "       ifnull(`addedByUser`,'') as `addedByUser` " & _
                         "From apinvoiceh  " & _
                         "where vendorCode = '" & Replace(Replace(txtVendorCode.Text, "\", "\\"), "'", "''") & "' " & _
                         "   and (`status` = 'Open') " & _
                         "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' " & _
                         "Order by apinvoiceh.transDate desc, transNo desc"
                End If
                data = vBasePage.GetSQLQuery(sql, Session("dbName"))
        End Select
        ' The grid is bound on every call, so each search replaces the previous grid contents.
        gvCopyFrom.DataSource = data
        gvCopyFrom.DataBind()
    End Sub


End Class
