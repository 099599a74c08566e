Imports System.Data
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports World = BeldeTix.BasePage
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports Newtonsoft

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rebuilds the child BP dropdown from customers whose fathercard equals the trimmed customer
    ''' code, putting a "no child" entry first and the rest by name in descending order.
    ''' </summary>
    Sub PopulateChildBP()
        Dim dtBranch As New DataTable
        Dim Branch As New World
        Dim strSQLQueryBranch As String = ""
        ' Backslashes and single quotes in the code are doubled before the code goes inside the
        ' quoted literal.
        strSQLQueryBranch = "SELECT `code`,        customername FROM customer WHERE fathercard = '" & Trim(txtCustomerCode.Text).Replace("\", "\\").Replace("'", "''") & "' ORDER BY customername DESC"
        dtBranch = Branch.GetSQLQuery(strSQLQueryBranch, Session("dbName"))
        ' Clearing first keeps repeated calls from stacking duplicate items.
        cboChildBP.Items.Clear()
        ' The empty value marks the no-child choice.
        cboChildBP.Items.Add(New ListItem("- No Child BP -", ""))
        For Each drBranch In dtBranch.Rows
            cboChildBP.Items.Add(New ListItem(drBranch("customername"), drBranch("code")))
        Next
    End Sub

End Class
