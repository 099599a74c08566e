Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Globalization.CultureInfo
Imports System.Web.UI


''' <summary>
''' Web page that records a receipt from production against a released production order. A new
''' receipt is built up across postbacks: serial or batch numbers go into serialtrans with a blank
''' transaction number, and unsaved form values are parked in session so they survive redirects.
''' Posting then writes the header, adds the completed quantity to stock, stamps the pending serials
''' with the new number and closes the production order, all in one database transaction. A posted
''' receipt is reopened read-only by putting its number in Session("transNo").
''' </summary>
Public Class ReceiptFromProductionForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formats a quantity with the pattern held in Session("Q_FormatQty"). The input is a string,
    ''' so text that is not numeric returns an empty string instead of being converted.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats a price with the session pattern Session("Q_FormatPrice"); the value is already a
    ''' Double, so it is passed to String.Format without conversion.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function

    ''' <summary>
    ''' Formats a percentage with the session pattern Session("Q_FormatPercent"), in the same way as
    ''' DisplayPrice.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function
    ''' <summary>
    ''' Runs at Init, before Load, so a request with no signed-in user is sent to the login page
    ''' before any data is loaded.
    ''' </summary>
    Private Sub ReceiptFromProductionForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Receipt from Production ")
    End Sub

    ''' <summary>
    ''' The production warehouse code and name are written to session on every request, including
    ''' postbacks, because btnPost_Click reads Session("prodWarehouseCode") to choose the itemBranch
    ''' row that receives stock.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("prodWarehouseCode") = "PWHSE"
        Session("prodWarehouseName") = "Production Warehouse"

        ' Only the first GET decides between new and view mode. Later postbacks keep the control
        ' values from view state.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Discards a receipt that has not been posted. Serial rows added for a new receipt carry the
    ''' session transaction number, which is blank until posting, so this delete removes only this
    ''' user's pending 'RP' serials before the parked form values are cleared and the list page is
    ''' shown.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim cmdText As String = ""
        Dim newTrans As New BasePage
        cmdText = "Delete From serialtrans Where fromModule='RP'   " & _
                  "   and transno=@transNo   " & _
                  "   and addedByUser = @usercd "
        ExecuteCommand(cmdText, _
                       New MySqlParameter("@transNo", Convert.ToString(Session("transNo"))), _
                       New MySqlParameter("@usercd", Convert.ToString(Session("usercd"))))

        InitializeSession()
        Response.Redirect("ReceiptFromProductionListForm.aspx")
    End Sub

    ''' <summary>
    ''' Fills the master page header from session (user, branch, department, module title). It also
    ''' chooses which navigation links show: a non-empty title shows the main-menu link and hides
    ''' change-password and logout, and an empty title does the reverse.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' The redirect comes first because the label assignments below read user details from
        ' session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblTemp As New Label
        lblTemp = Me.Page.Master.FindControl("lblName")
        lblTemp.Text = Session("usernm")
        lblTemp = Me.Page.Master.FindControl("lblBranch")
        lblTemp.Text = Session("brnme")
        lblTemp = Me.Page.Master.FindControl("lblDepartment")
        lblTemp.Text = Session("departmentName")
        lblTemp = Me.Page.Master.FindControl("lblModule")
        lblTemp.Text = mTitle
        Dim LinkTemp As New LinkButton
        If mTitle = "" Then
            LinkTemp = Me.Page.Master.FindControl("MainMenuLink")
            LinkTemp.Visible = False
            LinkTemp = Me.Page.Master.FindControl("ChangePasswordLink")
            LinkTemp.Visible = True
            LinkTemp = Me.Page.Master.FindControl("LogoutLink")
            LinkTemp.Visible = True
        Else
            LinkTemp = Me.Page.Master.FindControl("MainMenuLink")
            LinkTemp.Visible = True
            LinkTemp = Me.Page.Master.FindControl("ChangePasswordLink")
            LinkTemp.Visible = False
            LinkTemp = Me.Page.Master.FindControl("LogoutLink")
            LinkTemp.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Picks the page mode from Session("transNo"). A blank value starts a new receipt with a
    ''' freshly generated number and today's date, and restores any values parked by SaveSession
    ''' before a redirect. A non-blank value loads that posted receipt for viewing.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            ' GetSession must run after ClearFields. Otherwise the restored production order and
            ' quantities would be wiped.
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            txtProductionOrder.Focus()
        Else
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            ' The parked form values belong to the new-receipt flow only, so they are cleared when
            ' a posted receipt is opened.
            InitializeSession()
            ViewData()
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the saved receipt header for the number in txtTransNo and copies it into the form. The
    ''' item join is a left join with ifnull defaults, so a header whose product is no longer in
    ''' item still loads, with blank product fields and zero quantities.
    ''' </summary>
    Sub ViewData()
        Dim newTrans As New BasePage
        Dim newData As New DataTable
        Dim cmdText As String = ""
        cmdText = "select   " & _
                  "  p.transno,   " & _
                  "  p.brcode,   " & _
                  "  p.transDate,   " & _
                  "  ifnull(i.itmcode,'') as itmcode,   " & _
                  "  ifnull(i.itmnme,'') as product,   " & _
                  "  ifnull(i.manageItemBy,'') as manageItemBy,   " & _
                  "  ifnull(p.plannedQty,0) as plannedQty,   " & _
                  "  ifnull(p.completedQty,0) as completedQty,   " & _
                  "  ifnull(p.rejectedQty,0) as rejectedQty,   " & _
                  "  ifnull(p.reworkedQty,0) as reworkedQty,   " & _
                  "  p.productionTransNo From receiptfromproductionh p " & _
                  "Left Join item i on p.productNo = i.itmcode Where p.transno=@transNo"
        newData = GetDataTable(cmdText, New MySqlParameter("@transNo", Trim(txtTransNo.Text)))
        ' Only the first matching row is used. If no header row exists, nothing is filled in and
        ' the status label keeps its previous text.
        For Each itemrow In newData.Rows
            lblStatus.Text = "Posted"
            txtTransDate.Text = Format(CDate(itemrow("transDate")), "MM/dd/yyyy")
            txtProductionOrder.Text = itemrow("productionTransNo")
            txtProduct.Text = itemrow("product")
            txtProductCode.Text = itemrow("itmcode")
            txtPlanned.Text = itemrow("plannedQty")
            lblManagedBy.Text = itemrow("manageItemBy")
            txtCompleted.Text = itemrow("completedQty")
            txtRejected.Text = itemrow("rejectedQty")
            txtReworked.Text = itemrow("reworkedQty")

            ' Items whose manageItemBy is "None" carry no serial or batch numbers, so the link
            ' that opens the serial popup is hidden.
            If lblManagedBy.Text = "None" Then
                AddSerialLink.Style("display") = "none"
            Else
                AddSerialLink.Style("display") = "inline"
            End If
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Blanks only the header text fields. The quantity boxes and managed-by label are reset
    ''' separately by btnAddNew_Click and OnSelectedProductIndexChanged.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtProduct.Text = ""
        txtProductionOrder.Text = ""
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
    End Sub

    ''' <summary>
    ''' Posts the receipt after ValidateFields passes. The production order row supplies the type,
    ''' BOM, planned quantity and date for the header. The outer loop retries with a new number when
    ''' the current number already exists in receiptfromproductionh, for example if another user
    ''' posted it first. Once a free number is found, every write runs in a single transaction on
    ''' one connection, and the loop ends after that attempt whether it commits or rolls back.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPost.Click
        If ValidateFields() = False Then
            Exit Sub
        End If

        Dim newTrans As New BasePage
        Dim cmdText As String = ""

        'get from production order
        cmdText = "select " & _
                  "  p.transno, " & _
                  "  p.brcode, " & _
                  "  p.transDate, " & _
                  "  p.productionType, " & _
                  "  p.productNo, " & _
                  "  ifnull(i.itmnme,'') as itmnme, " & _
                  "  p.bomID, " & _
                  "  p.plannedQty, " & _
                  "  p.UoMName, " & _
                  "  p.remarks, " & _
                  "  p.isActive From productionorderh p " & _
                  "Left Join item i on i.itmCode = p.productNo " & _
                  "Where p.transno=@productionOrder"
        Dim chkProductionOrder As New DataTable
        ' Read outside the transaction. Its first row provides the header values that are not on
        ' the form.
        chkProductionOrder = GetDataTable(cmdText, New MySqlParameter("@productionOrder", Trim(txtProductionOrder.Text)))

        'check incase this is from a receipt lost on save
        Dim chkreceiptfromproduction As New DataTable
        Dim proceedSave As Boolean = True
        While proceedSave = True
            cmdText = "Select * From receiptfromproductionh where transNo = @transNo"
            chkreceiptfromproduction = GetDataTable(cmdText, New MySqlParameter("@transNo", Trim(txtTransNo.Text)))
            If chkreceiptfromproduction.Rows.Count > 0 Then
                proceedSave = True
                ' Regenerates from the current branch maximum. If RP-B1-000042 is taken and the
                ' maximum is now 42, the next try uses RP-B1-000043.
                txtTransNo.Text = GenerateNewTransNo()
            Else
                proceedSave = False

                Dim SQLConn As New MySqlConnection
                Dim SQLcmd As New MySqlCommand
                Dim SQLadapter As New MySqlDataAdapter
                Dim SQLds As New DataSet
                Dim SQLadapter2 As New MySqlDataAdapter
                Dim SQLds2 As New DataSet

                'opens connection
                SQLConn = newTrans.GetConnection(Session("dbName"))
                SQLConn.Open()
                Dim SQLTrans As MySqlTransaction
                ' ReadCommitted isolation with a shared transaction on SQLcmd. Every statement
                ' below either commits together or is rolled back together in the Catch block.
                SQLTrans = SQLConn.BeginTransaction(IsolationLevel.ReadCommitted)
                With SQLcmd
                    .Connection = SQLConn
                    .Transaction = SQLTrans
                End With
                Try
                    ' These parameters are added once and reused by every statement that follows,
                    ' which only change CommandText. Each statement therefore refers to the same
                    ' @transNo, @brcode, @warehouse, @productNo and @usercd values.
                    SQLcmd.Parameters.Clear()
                    SQLcmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                    SQLcmd.Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                    SQLcmd.Parameters.AddWithValue("@warehouse", Trim(Session("prodWarehouseCode")))
                    SQLcmd.Parameters.AddWithValue("@productionTransNo", Trim(txtProductionOrder.Text))
                    SQLcmd.Parameters.AddWithValue("@productNo", Trim(txtProductCode.Text))
                    SQLcmd.Parameters.AddWithValue("@usercd", Convert.ToString(Session("usercd")))

                    'Saves Header Details
                    For Each itemrow In chkProductionOrder.Rows
                        cmdText = "Insert Into receiptfromproductionh ( " & _
                                  "transno,  " & _
                                  "brcode,  " & _
                                  "warehouse,  " & _
                                  "transDate,  " & _
                                  "productionType,  " & _
                                  "productionTransNo,  " & _
                                  "productNo,  " & _
                                  "bomID,  " & _
                                  "plannedQty,  " & _
                                  "completedQty,  " & _
                                  "rejectedQty,  " & _
                                  "reworkedQty,  " & _
                                  "isActive,  " & _
                                  "dtAdded,  " & _
                                  "addedByuser  " & _
                                  ") Values (  " & _
                                  "@transNo,  " & _
                                  "@brcode,  " & _
                                  "@warehouse,  " & _
                                  "'" & Format(CDate(itemrow("transDate")), "yyyy-MM-dd") & "',  " & _
                                  "@productionType,  " & _
                                  "@productionTransNo,  " & _
                                  "@productNo,  " & _
                                  "@bomID,  " & _
                                  "'" & CDbl(itemrow("plannedQty")) & "',  " & _
                                  "'" & CDbl(txtCompleted.Text) & "',  " & _
                                  "'" & CDbl(txtRejected.Text) & "',  " & _
                                  "'" & CDbl(txtReworked.Text) & "',  " & _
                                  "'1',  " & _
                                  "now(),  " & _
                                  "@usercd " & _
                                  " ) "
                        ' These two parameters are added inside the loop. Posting therefore relies
                        ' on the production order query returning a row.
                        SQLcmd.Parameters.AddWithValue("@productionType", Trim(itemrow("productionType")))
                        SQLcmd.Parameters.AddWithValue("@bomID", Trim(itemrow("bomID")))
                        Exit For
                    Next

                    SQLcmd.CommandText = cmdText
                    SQLcmd.CommandType = CommandType.Text
                    SQLcmd.ExecuteNonQuery()

                    'add inventory to product
                    cmdText = " Select itemcode  " & _
                              "From itemBranch  " & _
                              " where itemcode=@productNo   " & _
                              " and brcode =@brcode   " & _
                              " and warehouse =@warehouse "

                    Dim cmdTransfer As New DataSet
                    Dim cmdTransfer_Datatable As New DataTable
                    ' The itemBranch lookup runs through a data adapter on the same command, so it
                    ' shares the open transaction and its parameters.
                    SQLcmd.CommandText = cmdText
                    SQLcmd.CommandTimeout = 360
                    SQLadapter = New MySqlDataAdapter(SQLcmd)
                    SQLadapter.Fill(cmdTransfer)
                    cmdTransfer_Datatable = cmdTransfer.Tables(0)
                    ' Stock for the product in this branch's production warehouse is created when
                    ' no row exists, or increased in place. For example, onHand 10 with 5
                    ' completed becomes 15. Rejected and reworked quantities are stored on the
                    ' header but not added to stock.
                    If cmdTransfer_Datatable.Rows.Count = 0 Then
                        'no item yet, insert
                        cmdText = "Insert into itemBranch ( " & _
                                  "itemcode,  " & _
                                  "brcode,  " & _
                                  "warehouse,  " & _
                                  "onHand,  " & _
                                  "isComitted,  " & _
                                  "onOrder,  " & _
                                  "stat  " & _
                                  ") Values (  " & _
                                  "@productNo,  " & _
                                  "@brcode, " & " @warehouse, " & " '" & CDbl(txtCompleted.Text) & "', " & " '0', " & " '0', " & " '1' " & " ) "
                        SQLcmd.CommandText = cmdText
                        SQLcmd.CommandType = CommandType.Text
                        SQLcmd.ExecuteNonQuery()
                    Else
                        'item exists, update
                        cmdText = "Update itemBranch set   " & _
                                  "  onHand = (onHand + " & CDbl(txtCompleted.Text) & ")  " & _
                                  "where itemcode=@productNo   " & _
                                  "  and brcode =@brcode   " & _
                                  "  and warehouse =@warehouse "
                        SQLcmd.CommandText = cmdText
                        SQLcmd.CommandType = CommandType.Text
                        SQLcmd.ExecuteNonQuery()
                    End If

                    ' The item-level on-hand total is raised by the same completed quantity as the
                    ' branch and warehouse row.
                    cmdText = "Update item set   " & _
                              "  onHand = (onHand + " & CDbl(txtCompleted.Text) & ")  " & _
                              "where itmcode=@productNo "
                    SQLcmd.CommandText = cmdText
                    SQLcmd.CommandType = CommandType.Text
                    SQLcmd.ExecuteNonQuery()

                    'update serialtrans
                    cmdText = "Update serialtrans set   " & _
                              "  transno=@transNo " & _
                              "where transno=''   " & _
                              "    and fromModule = 'RP'   " & _
                              "    and isActive = '1'   " & _
                              "    and addedByUser=@usercd"
                    SQLcmd.CommandText = cmdText
                    SQLcmd.CommandType = CommandType.Text
                    SQLcmd.ExecuteNonQuery()

                    'update osri
                    cmdText = "Update OSRI O " & _
                              "LEFT JOIN serialtrans S on O.serialNo=S.serialNo and O.itemcode=S.itemCode " & _
                              "SET   " & _
                              "  O.`status`='1' " & _
                              "where S.transno=@transNo   " & _
                              "    and S.fromModule = 'RP'   " & _
                              "    and S.isActive = '1'   " & _
                              "    and S.addedByUser=@usercd"
                    SQLcmd.CommandText = cmdText
                    SQLcmd.CommandType = CommandType.Text
                    SQLcmd.ExecuteNonQuery()

                    'update productionorderh
                    cmdText = "Update productionorderh SET   " & _
                              "  productionStat ='Closed' " & _
                              "where transno=@productionTransNo "
                    SQLcmd.CommandText = cmdText
                    SQLcmd.CommandType = CommandType.Text
                    SQLcmd.ExecuteNonQuery()

                    SQLTrans.Commit()
                    SQLadapter.Dispose()
                    SQLcmd.Dispose()
                    SQLConn.Close()

                    ' Switching Session("transNo") to the posted number puts the page into view
                    ' mode, the same state LoadData produces for an existing receipt.
                    Session("transNo") = txtTransNo.Text

                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False

                    lblStatus.Text = "Posted"
                    InitializeSession()
                    ViewData()
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    btnPrint.Visible = True
                    btnAddNew.Visible = True
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                Catch ex As Exception
                    ' Any failure in the statements above undoes all of them. The single quotes
                    ' are removed from the message before it is shown in the popup.
                    SQLTrans.Rollback()
                    SQLadapter.Dispose()
                    SQLcmd.Dispose()
                    SQLConn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' Checks the form before posting and shows one popup for the first problem found. The
    ''' production order must be chosen and all three quantities must be numeric. For items managed
    ''' by serial or batch, the number of active pending serials must equal the completed quantity,
    ''' and none of them may already exist in OSRI for the item.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtProductionOrder.Text) = "" Then
            ShowPopupMessage("Please select a production order.", "No Production Order Selected")
            Return False
        End If

        If IsNumeric(txtCompleted.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value in the completed qty.", "Invalid entry")
            Return False
        End If

        If IsNumeric(txtRejected.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value in the rejected qty.", "Invalid entry")
            Return False
        End If

        If IsNumeric(txtReworked.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value in the reworked qty.", "Invalid entry")
            Return False
        End If

        Dim cmdText As String = ""
        Dim newTrans As New BasePage
        Dim newData As New DataTable

        ' The comparison is on the upper-cased label, so any casing of "None" skips the serial
        ' checks.
        If UCase(lblManagedBy.Text) <> "NONE" Then
            'check if serial/batch no was already added
            Dim newData2 As New DataTable
            ' Counts the pending serials under the session transaction number, which is blank for
            ' a new receipt. This is the same blank number that btnAddSerialNoPop_Click writes.
            ' The count is limited to this user, this item and active 'RP' rows.
            cmdText = "select ifnull(count(transID),0) as serialCount " & _
                      "From serialtrans p where p.transno=@transNo " & _
                      "       and p.isActive = '1' " & _
                      "       and p.fromModule = 'RP' " & _
                      "       and p.itemcode =@itemCode " & _
                      "       and p.addedByUser=@usercd "
            newData2 = GetDataTable(cmdText, _
                                    New MySqlParameter("@transNo", Convert.ToString(Session("transNo"))), _
                                    New MySqlParameter("@itemCode", txtProductCode.Text), _
                                    New MySqlParameter("@usercd", Convert.ToString(Session("usercd"))))

            If newData2.Rows.Count > 0 Then
                For Each itemrow In newData2.Rows
                    If CDbl(itemrow("serialCount")) = 0 Then
                        ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                        Return False
                    End If
                    ' The count must match the completed quantity exactly. For example, a
                    ' completed quantity of 3 requires exactly 3 active serial or batch rows, and
                    ' 2 or 4 are both rejected.
                    If CDbl(itemrow("serialCount")) <> CDbl(txtCompleted.Text) Then
                        ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                        Return False
                    End If
                Next

                'check if serial/batch no was already added
                Dim countSerial As New DataTable
                cmdText = "select itemCode, serialNo " & _
                          "From serialtrans p where p.transno=@transNo " & _
                          "       and p.isActive = '1' " & _
                          "       and p.fromModule = 'RP' " & _
                          "       and p.itemcode =@itemCode " & _
                          "       and p.addedByUser=@usercd "
                countSerial = GetDataTable(cmdText, _
                                           New MySqlParameter("@transNo", Convert.ToString(Session("transNo"))), _
                                           New MySqlParameter("@itemCode", txtProductCode.Text), _
                                           New MySqlParameter("@usercd", Convert.ToString(Session("usercd"))))

                ' Each pending serial is looked up in OSRI for the same item. The first one that
                ' is already there stops the post, so the same serial is not received twice.
                For Each itemrow In countSerial.Rows
                    Dim newData3 As New DataTable
                    cmdText = "select serialNo From OSRI where itemcode =@itemCode" & _
                              "        and serialNo =@serialNo "
                    newData3 = GetDataTable(cmdText, _
                                            New MySqlParameter("@itemCode", txtProductCode.Text), _
                                            New MySqlParameter("@serialNo", Convert.ToString(itemrow("serialNo"))))

                    If newData3.Rows.Count > 0 Then
                        ShowPopupMessage("Serial no " & itemrow("serialNo") & " already exists for item " & txtProduct.Text & ". Kindly double check if this is correct.", "Serial/batch exists")
                        Return False
                    End If
                Next
            Else
                ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Looks up OSRI rows for an item code, joined to item for its name, hold flag and group
    ''' fields. It returns early when no rows match and otherwise reads only up to the first row.
    ''' </summary>
    Sub GetItem(ByVal mItemCode As String)
        Dim cmdTable As New DataTable
        Dim mySQL As String = ""
        Dim newTrans As New BasePage
        mySQL = "SELECT " & _
                "        o.itemcode, " & _
                "        i.itmnme, " & _
                "        i.onhold, " & _
                "        o.`status`, " & _
                "        i.invntitem, " & _
                "        i.itmsgrpcod, " & _
                "        i.itmsgrpnam, " & _
                "        i.firmname FROM osri o " & _
                "Left Join item i on i.itmcode=o.itemcode where o.itemcode=@itemCode "
        cmdTable = GetDataTable(mySQL, New MySqlParameter("@itemCode", Trim(mItemCode)))

        If cmdTable.Rows.Count = 0 Then
            Exit Sub
        End If
        For Each objrow In cmdTable.Rows
            Exit For
        Next
    End Sub

    Sub GetItemBySerial(ByVal serialNo As String)
        Dim cmdTable As New DataTable
        Dim mySQL As String = ""
        Dim newTrans As New BasePage
        mySQL = "SELECT " & _
                "        o.itemcode, " & _
                "        i.itmnme, " & _
                "        i.onhold, " & _
                "        o.`status`, " & _
                "        i.invntitem, " & _
                "        i.itmsgrpcod, " & _
                "        i.itmsgrpnam, " & _
                "        i.firmname FROM osri o " & _
                "Left Join item i on i.itmcode=o.itemcode where o.serialNo=@itemCode "
        cmdTable = GetDataTable(mySQL, New MySqlParameter("@itemCode", Trim(serialNo)))

        If cmdTable.Rows.Count = 0 Then
            Exit Sub
        End If
        For Each objrow In cmdTable.Rows
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Builds the next receipt number for the current branch in the format
    ''' RP-&lt;branch&gt;-NNNNNN. It takes the highest numeric value of the last six characters
    ''' among the branch's existing numbers and adds one. For branch B1 with a maximum of 41, the
    ''' result is RP-B1-000042. With no rows, ifnull yields 0 and the result is RP-B1-000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim cmdTable As New DataTable
        Dim mySQL As String = ""
        Dim MaxTrans As Long = 0
        Dim newTrans As New BasePage
        mySQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM receiptfromProductionh where brcode=@brcode"
        cmdTable = GetDataTable(mySQL, New MySqlParameter("@brcode", Convert.ToString(Session("brcode"))))

        For Each itemrow In cmdTable.Rows
            MaxTrans = itemrow("MaxTrans")
            Exit For
        Next

        ' PadLeft(6) only adds zeros and never truncates. A count above 999999 would produce seven
        ' digits, and only the last six would be read back by the query.
        GenerateNewTransNo = "RP-" & Session("brcode") & "-" & (MaxTrans + 1).ToString().PadLeft(6, "0")
    End Function

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("ReceiptFromProductionListForm.aspx")
    End Sub

    ''' <summary>
    ''' Deletes every goodsreturnl line and every pending 'RP' serial for the item code in the
    ''' clicked link's CommandArgument, limited to the session transaction and user. It parks the
    ''' form values and reloads the same URL, so LoadData and GetSession rebuild the page from
    ''' session.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim cmdText As String = ""
        Dim newTrans As New BasePage

        ' TryCast returns Nothing if the sender is not a LinkButton. The next line would then
        ' fail, so this handler must only be wired to LinkButtons.
        Dim buttonSend As LinkButton = TryCast(sender, LinkButton)
        Dim code As String = buttonSend.CommandArgument

        'items
        cmdText = "Delete From goodsreturnl " & _
                  "Where itemcd=@itemCode  " & _
                  "    and transno=@transNo" & _
                  "   and usercd = @usercd "
        ExecuteCommand(cmdText, _
                       New MySqlParameter("@itemCode", Trim(code)), _
                       New MySqlParameter("@transNo", Convert.ToString(Session("transNo"))), _
                       New MySqlParameter("@usercd", Convert.ToString(Session("usercd"))))

        'serial
        cmdText = "Delete From serialtrans Where itemcode=@itemCode  " & _
            "    and fromModule='RP'     and transno=@transNo" & _
            "   and addedByUser = @usercd "
        ExecuteCommand(cmdText, _
                       New MySqlParameter("@itemCode", Trim(code)), _
                       New MySqlParameter("@transNo", Convert.ToString(Session("transNo"))), _
                       New MySqlParameter("@usercd", Convert.ToString(Session("usercd"))))

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Runs a parameterized query on its own connection and returns the rows. The data adapter
    ''' opens and closes the connection itself, and the Using blocks dispose the connection, command
    ''' and adapter even if Fill throws.
    ''' </summary>
    Private Function GetDataTable(ByVal cmdText As String, ByVal ParamArray params() As MySqlParameter) As DataTable
        Dim newTrans As New BasePage
        Dim result As New DataTable
        Using SQLConn As MySqlConnection = newTrans.GetConnection(Session("dbname"))
            Using SQLcmd As New MySqlCommand(cmdText, SQLConn)
                SQLcmd.Parameters.AddRange(params)
                Using SQLadapter As New MySqlDataAdapter(SQLcmd)
                    SQLadapter.Fill(result)
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Runs one parameterized statement on its own short-lived connection. Each call commits
    ''' independently, unlike the shared transaction in btnPost_Click.
    ''' </summary>
    Private Sub ExecuteCommand(ByVal cmdText As String, ByVal ParamArray params() As MySqlParameter)
        Dim newTrans As New BasePage
        Using SQLConn As MySqlConnection = newTrans.GetConnection(Session("dbname"))
            SQLConn.Open()
            Using SQLcmd As New MySqlCommand(cmdText, SQLConn)
                SQLcmd.Parameters.AddRange(params)
                SQLcmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Calls the client-side AlertMessage function with both strings escaped for a single-quoted
    ''' JavaScript literal. Every call registers under the key "Alert" on the Page type, and
    ''' ScriptManager keeps only the first block registered under a given type and key, so only one
    ''' popup appears per request.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & System.Web.HttpUtility.JavaScriptStringEncode(message) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(messageHeading) & "');", True)
    End Sub

    ''' <summary>
    ''' Resets the page to the new-receipt state: it clears the session transaction number and
    ''' parked values, generates a new number, zeroes the quantities and shows Post and Cancel in
    ''' place of Print and Add New.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        txtProductionOrder.Text = ""
        txtProduct.Text = ""
        txtProductCode.Text = ""
        txtPlanned.Text = "0"
        lblManagedBy.Text = ""
        txtCompleted.Text = "0"
        txtRejected.Text = "0"
        txtReworked.Text = "0"

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
    End Sub
    ''' <summary>
    ''' Clears the values that SaveSession parks between redirects. After this, GetSession finds a
    ''' blank production order and restores nothing.
    ''' </summary>
    Sub InitializeSession()
        Session("productionOrder") = ""
        Session("product") = ""
        Session("plannedQty") = ""
        Session("completedQty") = ""
        Session("RejectedQty") = ""
    End Sub

    ''' <summary>
    ''' Restores parked values only when a production order was parked. Product code, reworked
    ''' quantity and managed-by are not among the restored fields.
    ''' </summary>
    Sub GetSession()
        If Trim(Session("productionOrder")) <> "" Then
            txtProductionOrder.Text = Session("productionOrder")
            txtProduct.Text = Session("product")
            txtPlanned.Text = Session("plannedQty")
            txtCompleted.Text = Session("completedQty")
            txtRejected.Text = Session("RejectedQty")
        End If
    End Sub

    ''' <summary>
    ''' Parks the production order, product name, planned, completed and rejected quantities in
    ''' session before a redirect, for GetSession to restore on the next first-time load.
    ''' </summary>
    Sub SaveSession()
        Session("productionOrder") = Trim(txtProductionOrder.Text)
        Session("product") = Trim(txtProduct.Text)
        Session("plannedQty") = Trim(txtPlanned.Text)
        Session("completedQty") = Trim(txtCompleted.Text)
        Session("RejectedQty") = Trim(txtRejected.Text)
    End Sub

    ''' <summary>
    ''' Lists released production orders whose product name contains the search text, binds them to
    ''' the grid and reopens the search popup on the client. The pattern is wrapped in % on both
    ''' sides, so an empty search lists every released order.
    ''' </summary>
    Protected Sub btnSearchProduct_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchProduct.Click
        Dim cmdTable As New DataTable
        Dim newData As New BasePage
        Dim cmdText As String = ""

        cmdText = "select i.itmnme as product, " & _
                  "       p.transNo, " & _
                  "       date_format(p.transdate,'%m/%d/%Y') as transdate " & _
                  "From productionorderh P  " & _
                  "Left Join Item i on p.productNo = i.itmcode  where i.itmnme like @search " & _
                  "       and (p.`productionStat` = 'Released') Order by product "
        cmdTable = GetDataTable(cmdText, New MySqlParameter("@search", "%" & Trim(txtSearchProduct.Text) & "%"))

        gvProductList.DataSource = cmdTable
        gvProductList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchProduct();", True)

    End Sub

    ''' <summary>
    ''' Takes the production order number from the selected row's first cell and the product name
    ''' from its third cell. It then loads the order's planned quantity, item code and managed-by
    ''' mode, zeroes the entered quantities and shows or hides the serial link.
    ''' </summary>
    Protected Sub OnSelectedProductIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvProductList.SelectedIndexChanged
        Dim productNo As String = gvProductList.SelectedRow.Cells(0).Text
        Dim productName As String = gvProductList.SelectedRow.Cells(2).Text

        txtProductionOrder.Text = productNo
        txtProduct.Text = productName

        Dim cmdText As String = ""
        Dim newTrans As New BasePage
        Dim cmdTable As New DataTable
        Dim newData2 As New DataTable

        cmdText = "select p.productNo, " & _
                  "       i.itmcode, " & _
                  "       i.itmnme, " & _
                  "       i.manageItemBy, " & _
                  "       p.plannedQty From productionorderh p " & _
                  "Left Join item i on p.productNo = i.itmcode where p.transno=@transNo "
        newData2 = GetDataTable(cmdText, New MySqlParameter("@transNo", productNo))

        ' If the order number matches no row, the previous planned quantity, item code and
        ' quantities stay on the form.
        For Each itemrow In newData2.Rows
            txtPlanned.Text = itemrow("plannedQty")
            lblManagedBy.Text = itemrow("manageItemBy")
            txtProductCode.Text = itemrow("itmcode")
            txtCompleted.Text = "0"
            txtRejected.Text = "0"
            txtReworked.Text = "0"
        Next

        If lblManagedBy.Text = "None" Then
            AddSerialLink.Style("display") = "none"
        Else
            AddSerialLink.Style("display") = "inline"
        End If

        txtCompleted.Enabled = True
        txtRejected.Enabled = True
        txtReworked.Enabled = True
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchProduct();", True)
    End Sub

    Protected Sub lnkBtnDelete_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Removes a pending serial from the popup list by setting isActive to 0 rather than deleting
    ''' the row. Inactive rows are excluded from the list, the validation count and the posting
    ''' update. The popup is then refreshed and reopened.
    ''' </summary>
    Protected Sub OnSelectedSerialIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvSerial.SelectedIndexChanged
        Dim cmdTable As New DataTable
        Dim newData As New BasePage

        Dim cmdText2 As String = ""
        Dim serialNo As String = gvSerial.SelectedRow.Cells(0).Text

        cmdText2 = "Update serialtrans SET  " & _
                   "     isActive = 0 " & _
                   " where itemcode = @itemCode " & _
                   "   and isActive = '1' " & _
                   "   and serialNo = @serialNo " & _
                   "   and fromModule = 'RP' " & _
                   "   and transNo = @transNo " & _
                   "Order by serialNo, dtAdded "
        ExecuteCommand(cmdText2, _
                       New MySqlParameter("@itemCode", Trim(txtItemCodePop.Text)), _
                       New MySqlParameter("@serialNo", Trim(serialNo)), _
                       New MySqlParameter("@transNo", Trim(Session("transNo"))))

        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text))

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Fills the serial popup with the active 'RP' serials for an item and transaction number. The
    ''' second grid column shows only for a new receipt. The add button is disabled once the list
    ''' reaches the item quantity, for example when 3 serials are listed against a quantity of 3.
    ''' </summary>
    Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim cmdTable As New DataTable
        Dim newData As New BasePage
        Dim cmdText As String = ""
        cmdText = "select serialNo, " & _
                  "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " & _
                  "From serialtrans  where itemcode = @itemCode " & _
                  "   and isActive = '1' " & _
                  "   and fromModule = 'RP' " & _
                  "   and transNo = @transNo " & _
                  "Order by serialNo, dtAdded"
        cmdTable = GetDataTable(cmdText, _
                                New MySqlParameter("@itemCode", Convert.ToString(mItemCode)), _
                                New MySqlParameter("@transNo", Trim(mTransNo)))

        gvSerial.DataSource = cmdTable
        gvSerial.DataBind()

        If Session("transNo") = "" Then
            gvSerial.Columns(1).Visible = True
        Else
            gvSerial.Columns(1).Visible = False
        End If

        ' Enabling depends on exact equality, so the button is enabled again whenever the row
        ' count differs from the quantity in either direction.
        If cmdTable.Rows.Count = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Adds one serial or batch number for the popup's item under the session transaction number,
    ''' which is blank before posting. btnPost_Click later assigns these rows to the new receipt.
    ''' The input box is cleared and the list rebuilt, which may disable the add button.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim cmdTable As New DataTable
        Dim newTrans As New BasePage
        Dim cmdText As String = ""
        ' expiry stays Nothing in this handler, so the expiration date column receives null.
        Dim expiry As Nullable(Of Date) = Nothing
        cmdText = "Insert Into serialtrans (  " & _
                  "  fromModule,  " & _
                  "  transNo,  " & _
                  "  itemCode,  " & _
                  "  serialNo,  " & _
                  "  expirationdate,  " & _
                  "  isActive,  " & _
                  "  addedByUser,  " & _
                  "  dtAdded " & _
                  ") Values ( " & _
                  " " & _
                  "  'RP',  " & _
                  "  @transNo,  " & _
                  "  @itemCode,  " & _
                  "  @serialNo,  " & _
                  "   " & IIf(Not IsNothing(expiry), "'" & Format(expiry, "yyyy-MM-dd") & "'", "null") & ", " & _
                  " " & _
                  "  '1', " & _
                  " " & _
                  "  @usercd, " & _
                  " " & _
                  "  now() " & _
                  ")"
        ExecuteCommand(cmdText, _
                       New MySqlParameter("@transNo", Trim(Session("transNo"))), _
                       New MySqlParameter("@itemCode", Trim(txtItemCodePop.Text)), _
                       New MySqlParameter("@serialNo", Trim(txtSerialNoPop.Text)), _
                       New MySqlParameter("@usercd", Trim(Session("usercd"))))

        txtSerialNoPop.Text = ""
        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text))

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Saves an edited issued quantity on the issuerawmaterialsl line that matches the item,
    ''' session transaction and production order. It then parks the form values and reloads the
    ''' page. Non-numeric input makes no change and does not reload.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveEdit.Click
        Dim cmdTable As New DataTable
        Dim newData As New BasePage
        Dim cmdText As String = ""
        Dim expiry As Nullable(Of Date) = Nothing

        If IsNumeric(txtEditIssued.Text) Then
            cmdText = "Update issuerawmaterialsl SET   " & _
                      " issued = '" & CDbl(txtEditIssued.Text) & "' " & _
                      "where itemcd = @itemCode " & _
                      "   and isActive = '1' " & _
                      "   and transNo = @transNo " & _
                      "   and productionTransNo = @productionTransNo"
            ExecuteCommand(cmdText, _
                           New MySqlParameter("@itemCode", Trim(txtEditItemCode.Text)), _
                           New MySqlParameter("@transNo", Trim(Session("transNo"))), _
                           New MySqlParameter("@productionTransNo", Trim(txtProductionOrder.Text)))

            SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        Else

        End If
    End Sub

End Class
