Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web.UI
Imports QS
Imports cl = QS.CommonLogic
Imports db = QS.dbobject
Imports System.Web.Services
Imports System.Web.Script.Services
Imports cms = QS.CMSClass


Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds serial numbers as txtString followed by a zero-padded counter that starts at
    ''' txtNumber. They are stored as serialtrans rows for the current GRPO line.
    ''' </summary>
    Private Sub btnAutoCreate_Click(sender As Object, e As EventArgs) Handles btnAutoCreate.Click
        Dim dt As New DataTable
        Dim bs As New BasePage
        Dim strsql As String = ""
        Dim expdate As Nullable(Of Date)

        lblSerialPopStat.Text = ""
        ' A non-numeric counter stops here. The popup is reopened with the message and the inputs
        ' are kept.
        If Not IsNumeric(txtNumber.Text) Then
            lblSerialPopStat.Text = "Auto Add Failed! Please enter a valid numeric combination for the numeric section."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' An expiration date that cannot be parsed is stored as NULL in the insert.
        If IsDate(txtExpirationDate.Text) Then

            expdate = CDate(txtExpirationDate.Text)
        Else

            expdate = Nothing

        End If
        Dim serialNo As String = ""
        ' The pad width is the typed length, so leading zeros survive. For example, "0007" gives
        ' width 4 and start 7, producing "0007", then "0008". A counter that outgrows the width is
        ' not cut: "99" then "100".
        Dim numberLenght As Integer = Len(txtNumber.Text)
        Dim numberStart As Double = CDbl(txtNumber.Text)

        ' With txtQtyPop enabled, one serial carries the whole quantity, qty × items per unit.
        ' Otherwise one serial with qty 1 is created per unit.
        If txtQtyPop.Enabled Then
            serialNo = txtString.Text & numberStart.ToString().PadLeft(numberLenght, "0"c)
            ' A serial counts as taken only if osri has it with status 0.
            strsql = "select serialno from osri where serialno='" & Replace(Trim(serialNo), "'", "''") & "' and status=0 "

            dt = bs.GetSQLQuery(strsql, Session("dbname"))

            If dt.Rows.Count > 0 Then
                lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Exit Sub
            End If

            strsql = "Insert Into serialtrans (  " & _
                    "  fromModule,  " & _
                     "  transNo,  " & _
                     "  itemCode,  " & _
                     "  serialNo,  " & _
                     "  qty,  " & _
                     "  remqty,  " & _
                     "  expirationdate, " & _
                    "   LID, " & _
                    "   isActive,  " & _
                    "  addedByUser,  " & _
                     "  dtAdded  " & _
                    ") Values ( " & _
                    "    'GRPO',  " & _
                     "  '" & Trim(Session("grpotransNo")) & "',  " & _
                     "  '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "',  " & _
                    "  '" & Replace(Trim(serialNo), "'", "''") & "',  " & _
                    "  '" & txtItemQtyPop.Text * txtItemsPerUnitPop.Text & "',  " & _
                     "  '" & txtItemQtyPop.Text * txtItemsPerUnitPop.Text & "',   " & _
                    "  " & IIf(Not IsNothing(expdate), "'" & Format(expdate, "yyyy-MM-dd") & "'", "null") & ", " & _
                   "   '" & Replace(txtItemGRPOLID.Text, "'", "''") & "'," & _
                   "   '1', " & _
                   "   '" & Trim(Session("usercd")) & "', " & _
                     "   now() " & _
                     ")"
            ' A single row is inserted, with qty and remqty both set to the full product.
            bs.RunSQL(strsql, Session("dbName"))

        Else
            Dim a As Integer
            ' CInt rounds the product, with halves going to the even number. For example, 2.5 × 1
            ' gives 2. Quantity 2 with 6 per unit gives a = 12, so ABC0001 through ABC0012 are
            ' created.
            a = CInt(CDbl(txtItemQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text))

            For i As Integer = 1 To a
                serialNo = txtString.Text & numberStart.ToString().PadLeft(numberLenght, "0"c)
                strsql = "select serialno from osri where serialno='" & Replace(Trim(serialNo), "'", "''") & "' and status=0 "

                dt = bs.GetSQLQuery(strsql, Session("dbname"))

                ' The check runs once per serial. A collision exits mid-loop, while rows inserted
                ' in earlier passes remain.
                If dt.Rows.Count > 0 Then
                    lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                    Exit Sub
                End If

                strsql = "Insert Into serialtrans (  " & _
                    "  fromModule,  " & _
                     "  transNo,  " & _
                     "  itemCode,  " & _
                     "  serialNo,  " & _
                     "  qty,  " & _
                     "  remqty,  " & _
                     "  expirationdate, " & _
                    "   LID, " & _
                   "  isActive,  " & _
                    "  addedByUser,  " & _
                     "  dtAdded  " & _
                    ") Values ( " & _
                    "    'GRPO',  " & _
                     "  '" & Trim(Session("grpotransNo")) & "',  " & _
                     "  '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "',  " & _
                    "  '" & Replace(Trim(serialNo), "'", "''") & "',  " & _
                    "  '1',  " & _
                     "  '1',   " & _
                    "  " & IIf(Not IsNothing(expdate), "'" & Format(expdate, "yyyy-MM-dd") & "'", "null") & ", " & _
                   "   '" & Replace(txtItemGRPOLID.Text, "'", "''") & "'," & _
                   "   '1', " & _
                   "   '" & Trim(Session("usercd")) & "', " & _
                     "   now() " & _
                     ")"

                bs.RunSQL(strsql, Session("dbName"))

                ' The counter advances only after the insert, so each pass formats the next
                ' number.
                numberStart = numberStart + 1
            Next

        End If


        ' Inputs are cleared only when every insert succeeded, because the failure paths exit
        ' before reaching this point.
        txtSerialNoPop.Text = ""
        txtString.Text = ""
        txtNumber.Text = ""
        lblSerialPopStat.Text = ""

        ' Rebinds the serial list for this transaction, item and line, then reopens the popup so
        ' the new serials are visible.
        PopulateSerial(Session("grpotransNo"), Trim(txtItemCodePop.Text), txtItemGRPOLID.Text)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)

    End Sub


End Class
