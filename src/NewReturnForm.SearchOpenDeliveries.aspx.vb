' Finds a customer's open deliveries whose transaction number contains the given fragment and
' binds them, newest first, to the copy-from grid. It takes the customer code and name from the
' page's text boxes.
Imports System.Data
Imports QCore.DocumentCode
Imports QCore
Imports System.Net.Mail

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim ds As New DataTable
        Dim basepage As New BasePage
        Dim sql As String = ""

        sql = "select transNo, " & _
              "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
              "       '" & SqlText(Me.txtCustomerName.Text) & "' as customerName " & _
              "From deliveryh  where customerCode = '" & SqlText(Me.txtCustomerCode.Text) & "' " & _
              "   and `status` = 'Open' " & _
              "   and transNo like '%" & SqlText(Trim(mTransNo).Replace("\", "\\")) & "%'" & _
              " Order by deliveryh.transDate desc, transNo desc"

        ds = basepage.GetSQLQuery(sql, Session("dbName"))
        Me.gvCopyFrom.DataSource = ds
        Me.gvCopyFrom.DataBind()

    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value can sit inside a quoted MySQL string
    ''' literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function


End Class
