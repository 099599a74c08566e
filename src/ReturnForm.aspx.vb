Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic

Public Class ReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load on every request, postbacks included, so the master page labels and
    ''' links are filled each time and not only on the first visit.
    ''' </summary>
    Private Sub ReturnForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Return Details")
    End Sub
    ''' <summary>
    ''' A missing user code sends the visitor to the login page. For the master page controls, the
    ''' new Label and LinkButton objects are discarded, because each variable is replaced by the
    ''' control that FindControl returns. Only the main menu link is shown on this page.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblcontrol As New Label
        lblcontrol = Me.Page.Master.FindControl("lblName")
        lblcontrol.Text = Session("usernm")

        lblcontrol = Me.Page.Master.FindControl("lblBranch")
        lblcontrol.Text = Session("brnme")

        lblcontrol = Me.Page.Master.FindControl("lblDepartment")
        lblcontrol.Text = Session("departmentName")

        lblcontrol = Me.Page.Master.FindControl("lblModule")
        lblcontrol.Text = mTitle

        Dim linkcontrol As New LinkButton
        linkcontrol = Me.Page.Master.FindControl("MainMenuLink")
        linkcontrol.Visible = True

        linkcontrol = Me.Page.Master.FindControl("ChangePasswordLink")
        linkcontrol.Visible = False

        linkcontrol = Me.Page.Master.FindControl("LogoutLink")
        linkcontrol.Visible = False
    End Sub

    ''' <summary>
    ''' The pay types and the pieces table are loaded only on the first request. Postbacks keep them
    ''' through view state, so the pieces added so far survive each button click.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulatePayType()
            LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Lists only pay types whose hold is '0', sorted by name, showing paynm and using paycd as the
    ''' value. It has to run before LoadData, because ViewData selects the stored rpayType from
    ''' these items.
    ''' </summary>
    Public Sub PopulatePayType()
        Dim dt As New DataTable
        Dim dbc As New BasePage
        dt = dbc.GetSQLQuery("select paycd, paynm from paytype where hold='0' Order by paynm ", Session("dbName"))

        cboPayType.Items.Clear()
        For Each rec As Object In dt.Rows
            cboPayType.Items.Add(New ListItem(rec("paynm"), rec("paycd")))
        Next
    End Sub

    ''' <summary>The pieces of the refund: while it is new they stay in the page, once posted they are read from refndl.</summary>
    Private Property Pieces As DataTable
        Get
            ' Builds the table on the first read with four untyped columns, so linettl is stored
            ' as formatted text such as "1,250.00". The column order must match the order of
            ' values passed to Rows.Add in btnAddItem_Click.
            If ViewState("pieces") Is Nothing Then
                Dim dt As New DataTable("pieces")
                For Each col As String In {"serno", "itemnm", "saleno", "linettl"}
                    dt.Columns.Add(col)
                Next
                ViewState("pieces") = dt
            End If
            Return ViewState("pieces")
        End Get
        Set(value As DataTable)
            ' Tables loaded through GetData arrive without a name, so they are renamed here to
            ' match the table this property builds.
            value.TableName = "pieces"
            ViewState("pieces") = value
        End Set
    End Property

    Public Sub LoadData()
        ' A session value that is missing compares equal to "" in Visual Basic, so it also opens
        ' the page as a new refund.
        Dim isNew As Boolean = (Session("transNo") = "")
        If isNew Then
            ' This number is only a preview; btnPost_Click computes it again when the refund is
            ' posted.
            txtTransNo.Text = GenerateNewTransNo()
            txtTransDate.Text = VB.Format(Now, "MM/dd/yyyy")
            lblStatus.Text = "New"
        Else
            txtTransNo.Text = Session("transNo")
            lblStatus.Text = "Posted"
            ViewData()
        End If

        ' All entry fields are editable only while the refund is new. A posted refund is shown
        ' read-only, and its Add and Post buttons are hidden.
        For Each ctl As WebControl In {txtTransDate, txtCMNo, cboPayType, txtCancelAmount, txtCashOut, txtTotalRefund, txtReason, txtSerialNo}
            ctl.Enabled = isNew
        Next
        txtTransNo.Enabled = False
        btnAddItem.Visible = isNew
        btnPost.Visible = isNew
        ' Hides the fifth grid column, index 4, when the refund is posted.
        gvList.Columns(4).Visible = isNew
        PopulateItems()
    End Sub

    ''' <summary>
    ''' Fills the header fields from the first refndh row with this number. The pay type is selected
    ''' only if it is still in the list, which can miss a pay type that is now on hold.
    ''' </summary>
    Public Sub ViewData()
        Dim dt As New DataTable
        Dim cmd As New MySqlCommand("select transDate, CMNo, rpayType, cancelAmount, cashOut, totalAmountRefund, reason From refndh Where transno=@transno")
        cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
        dt = GetData(cmd)

        For Each rec As Object In dt.Rows
            txtTransDate.Text = VB.Format(CDate(rec("transDate")), "MM/dd/yyyy")
            txtCMNo.Text = rec("CMNo").ToString
            If cboPayType.Items.FindByValue(rec("rpayType").ToString) IsNot Nothing Then
                cboPayType.SelectedValue = rec("rpayType").ToString
            End If
            ' A null amount turns into "" through ToString, and Val then gives 0, which shows as
            ' 0.00.
            txtCancelAmount.Text = FormatNumber(Val(rec("cancelAmount").ToString), 2)
            txtCashOut.Text = FormatNumber(Val(rec("cashOut").ToString), 2)
            txtTotalRefund.Text = FormatNumber(Val(rec("totalAmountRefund").ToString), 2)
            txtReason.Text = rec("reason").ToString
            Exit For
        Next

        ' refndl keeps only the serial and the item name, so saleno and linettl are returned as
        ' blanks under the names Pieces expects.
        cmd = New MySqlCommand("select serNo as serno, itemnm, '' as saleno, '' as linettl From refndl Where transNo=@transno")
        cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
        Pieces = GetData(cmd)
    End Sub

    Public Sub PopulateItems()
        gvList.DataSource = Pieces
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' The adapter opens and closes the connection itself while it fills the table, and Using
    ''' disposes the connection afterwards.
    ''' </summary>
    Private Function GetData(cmd As MySqlCommand) As DataTable
        Dim dbc As New BasePage
        Dim dt As New DataTable
        Using con As MySqlConnection = dbc.GetConnection(Session("dbName"))
            cmd.Connection = con
            Dim da As New MySqlDataAdapter(cmd)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function GenerateNewTransNo() As String
        ' Takes the highest number in the last six characters of this branch's refund numbers,
        ' then adds one. For example, if the highest is RF-01-000041, the result is RF-01-000042.
        ' A branch with no refunds gets 0 from ifnull, so its first number is 000001.
        Dim cmd As New MySqlCommand("SELECT ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM refndh where brcode=@brcode")
        cmd.Parameters.AddWithValue("@brcode", Session("brcode"))
        Dim ncnt As Long = 0
        For Each rec As Object In GetData(cmd).Rows
            ncnt = rec("MaxTrans")
            Exit For
        Next
        Return "RF-" & Session("brcode") & "-" & (ncnt + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>Adds the piece of the serial number with the cash sale it went out on; its serial is its item code, as the sale wrote it.</summary>
    Protected Sub btnAddItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddItem.Click
        Dim serialNo As String = Trim(txtSerialNo.Text)
        If serialNo = "" Then
            ShowPopupMessage("Please enter a valid serial number.", "No Item!")
            Return
        End If
        Dim dt As DataTable = Pieces
        ' Single quotes are doubled so the serial can be placed inside the quoted filter
        ' expression; the same serial cannot be added twice.
        If dt.Select("serno='" & serialNo.Replace("'", "''") & "'").Length > 0 Then
            ShowPopupMessage("This item is already in the list.", "Duplicate Item!")
            Return
        End If

        ' Finds the newest posted invoice line whose item code equals the serial and whose osri
        ' row has status 1. The invoice date orders the rows first, and the invoice number breaks
        ' ties on the same date.
        Dim cmd As New MySqlCommand("Select l.transNo, l.itemcd, l.itemnm, ifnull(l.linettl,0) as linettl " _
            & "From invl l Join invh h on l.transNo=h.transNo " _
            & "Join osri o on o.itemcode=l.itemcd " _
            & "Where l.itemcd=@serno and h.status='Posted' and o.status=1 " _
            & "Order by h.transDate desc, h.transNo desc Limit 1")
        cmd.Parameters.AddWithValue("@serno", serialNo)
        Dim sale As DataTable = GetData(cmd)
        If sale.Rows.Count = 0 Then
            ShowPopupMessage("This item has no sale record.", "No record found!")
            Return
        End If

        Dim rec As DataRow = sale.Rows(0)
        ' The values follow the column order serno, itemnm, saleno, linettl, with the line total
        ' stored as text with two decimals.
        dt.Rows.Add(rec("itemcd"), rec("itemnm"), rec("transNo"), FormatNumber(CType(rec("linettl"), Double), 2))
        ' Writes the table back to view state so the new row is kept for the next postback.
        Pieces = dt

        ' All three amount boxes are set to the sum of every piece. For example, pieces of
        ' 1,250.00 and 300.00 give 1,550.00 in each box, and the user can still edit the boxes
        ' before posting.
        Dim total As Double = 0
        For Each row As DataRow In dt.Rows
            total += CType(row("linettl"), Double)
        Next
        txtCancelAmount.Text = FormatNumber(total, 2)
        txtCashOut.Text = FormatNumber(total, 2)
        txtTotalRefund.Text = FormatNumber(total, 2)
        txtSerialNo.Text = ""
        PopulateItems()
    End Sub

    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim dt As DataTable = Pieces
        ' The link's CommandArgument holds the serial, quoted the same way as in btnAddItem_Click,
        ' and every matching row is removed.
        For Each row As DataRow In dt.Select("serno='" & TryCast(sender, LinkButton).CommandArgument.Replace("'", "''") & "'")
            dt.Rows.Remove(row)
        Next
        Pieces = dt
        PopulateItems()
    End Sub

    ''' <summary>
    ''' Posting needs at least one piece, a date that can be parsed, and three numeric amounts.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Pieces.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item")
            Return False
        End If
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid date.", "Invalid Date!")
            Return False
        End If
        If Not IsNumeric(txtCancelAmount.Text) Or Not IsNumeric(txtCashOut.Text) Or Not IsNumeric(txtTotalRefund.Text) Then
            ShowPopupMessage("Please enter a valid amount.", "Invalid Amount!")
            Return False
        End If
        Return True
    End Function

    ''' <summary>Writes the refund and its pieces and takes the pieces back into stock, as the exchange does its returned piece.</summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPost.Click
        If Not ValidateFields() Then
            Return
        End If
        Dim dbc As New BasePage
        ' The number is computed again just before the insert, from whatever refunds exist at that
        ' moment.
        txtTransNo.Text = GenerateNewTransNo()

        Using con As MySqlConnection = dbc.GetConnection(Session("dbName"))
            con.Open()
            ' The header, every line and every osri update share one transaction, so they are kept
            ' together or dropped together.
            Dim mytrans As MySqlTransaction = con.BeginTransaction(IsolationLevel.ReadCommitted)
            Try
                Dim cmd As New MySqlCommand("Insert Into refndh (transno, transDate, brcode, CMNo, rpayType, cancelAmount, cashOut, totalAmountRefund, reason, status) " _
                    & "Values (@transno, @transDate, @brcode, @CMNo, @rpayType, @cancelAmount, @cashOut, @totalAmountRefund, @reason, 'Posted')", con, mytrans)
                cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                cmd.Parameters.AddWithValue("@transDate", CDate(txtTransDate.Text))
                cmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                cmd.Parameters.AddWithValue("@CMNo", Trim(txtCMNo.Text))
                cmd.Parameters.AddWithValue("@rpayType", cboPayType.SelectedValue)
                cmd.Parameters.AddWithValue("@cancelAmount", CType(txtCancelAmount.Text, Double))
                cmd.Parameters.AddWithValue("@cashOut", CType(txtCashOut.Text, Double))
                cmd.Parameters.AddWithValue("@totalAmountRefund", CType(txtTotalRefund.Text, Double))
                cmd.Parameters.AddWithValue("@reason", Trim(txtReason.Text))
                ' The header is written with status 'Posted' directly.
                cmd.ExecuteNonQuery()

                For Each row As DataRow In Pieces.Rows
                    cmd = New MySqlCommand("Insert Into refndl (transNo, serNo, itemnm) Values (@transno, @serno, @itemnm)", con, mytrans)
                    cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                    cmd.Parameters.AddWithValue("@serno", row("serno"))
                    cmd.Parameters.AddWithValue("@itemnm", row("itemnm"))
                    cmd.ExecuteNonQuery()

                    ' Setting osri status to '0' means the lookup in btnAddItem_Click, which
                    ' requires status 1, no longer finds this serial.
                    cmd = New MySqlCommand("Update osri set status='0' where itemcode=@serno", con, mytrans)
                    cmd.Parameters.AddWithValue("@serno", row("serno"))
                    cmd.ExecuteNonQuery()
                Next
                mytrans.Commit()
            Catch ex As Exception
                ' Any failure rolls back everything written so far, including a failed date or
                ' amount conversion, because these conversions are inside the Try. The page then
                ' stays in new mode.
                mytrans.Rollback()
                ShowPopupMessage(ex.Message, "Error!")
                Return
            End Try
        End Using

        ' Storing the number makes LoadData take the posted branch, which reloads the refund from
        ' the database and locks the fields.
        Session("transNo") = txtTransNo.Text
        LoadData()
        ShowPopupMessage("Record Successfully Saved!", "Saved!")
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("ReturnListForm.aspx")
    End Sub

    ''' <summary>
    ''' Puts the text into the popup labels and calls Show on mpeMessagePopup.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message
        mpeMessagePopup.Show()
    End Sub
End Class
