' Lists the current customer's open deliveries whose transaction number contains the search text,
' and shows them in the copy-from grid.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Color
Imports Newtonsoft.Json

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    'Module 1 : Codes for Searching

    Public Sub SearchOpenTrans(ByVal mTransNo As String)

        Dim mdt As New DataTable
        Dim mdb As New BasePage
        Dim mSql As String = ""

        ' The customer name is copied from the textbox into every row. A search of " 12 " is
        ' trimmed to "12" and matches any transNo containing it. Newest dates come first, with
        ' ties ordered by transNo descending.
        mSql = "select transNo, " & _
               "       ifnull(customerRefNo, '') as refno, " & _
               "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
               "       '" & MySqlHelper.EscapeString(txtCustomerName.Text) & "' as customername" & _
               " From deliveryh  " & _
               "where customercode = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' " & _
               "   and `status` = 'Open' " & _
               "   and transNo like '%" & MySqlHelper.EscapeString(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
               "Order by deliveryh.transDate desc, transNo desc"

        ' The query runs against the database named in the session.
        mdt = mdb.GetSQLQuery(mSql, Session("dbName"))

        ' A result with no rows replaces any rows the grid showed before.
        gvCopyFrom.DataSource = mdt
        gvCopyFrom.DataBind()

    End Sub

End Class
