Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource

Partial Public Class ReceiptFGForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Backs the finished-goods receipt-from-production page. It checks a receipt before posting,
    ''' generates the next transaction number, deletes list lines, and runs the production-order
    ''' search popup. ValidateFields checks the header, then checks that list changes were applied.
    ''' It then loads the current lines and, for serial- or batch-managed output, compares
    ''' serialtrans entries against the line quantity and the OSRI table. Every user message goes
    ''' through ShowPopupMessage, which registers a client-side AlertMessage call. The session keys
    ''' productionOrder, product and productNo carry header fields across requests: SaveSession
    ''' writes them from the text boxes, GetSession reads them back, and InitializeSession blanks
    ''' them.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtProductionOrder.Text) = "" Then
            ShowPopupMessage("Please select a production order.", "No Production Order Selected")
            Return False
        End If

        '3. Check if List is Finalized
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        Dim ds As New DataTable
        Dim mySql As String = ""
        Dim dB As New BasePage
        ' An empty transNo marks an unsaved draft. Draft lines carry transno '' and are told apart
        ' only by branch and adding user. A saved transaction instead reads every line with its
        ' number, whoever added it.
        If Session("transNo") = "" Then
            mySql = "select p.itemcd, " & _
            "       p.itemnm, " & _
            "       p.transtype, " & _
            "       p.LiD, " & _
            "       p.qty, " & _
            "       i.manageItemBy " & _
            "From receiptfromproductionl p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
            "       and p.brcode='" & Session("brcode") & "'" & _
            "       and p.addedbyUser='" & Session("usercd") & "' " & _
            "Order by p.dtAdded desc "
        Else
            mySql = "select p.itemcd, " & _
            "       p.itemnm, " & _
            "       p.transtype, " & _
            "       p.LiD, " & _
            "       p.qty, " & _
            "       i.manageItemBy " & _
            "From receiptfromproductionl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Session("transNo") & "' "
        End If
        ds = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
        'check if empty
        If ds.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        ' Only lines whose item is managed by something other than NONE and whose transtype is
        ' Completed or Reworked get serial/batch checks. Every other line passes without further
        ' queries.
        For Each r In ds.Rows
            'SERIAL
            If UCase(r("manageItemBy")) <> "NONE" And _
                (UCase(r("transtype")) = "COMPLETED" Or UCase(r("transtype")) = "REWORKED") Then

                '1. Check If There is still Serial Number 
                Dim ds2 As New DataTable
                Dim ds1 As New DataTable
                ' Sums the quantities of active RP serialtrans rows for this line ID, item and
                ' user. Because the sum is wrapped in ifnull, a line with no entries gives a
                ' single row with 0 rather than a NULL.
                mySql = "select ifnull(sum(qty),0) as serialCount From serialtrans p where p.transno='" & Session("transNo") & "' " & _
                 "       and p.isActive = '1' " & _
                 "       and p.fromModule = 'RP' " & _
                "       and p.LID ='" & Replace(r("lid"), "'", "''") & "' " & _
                "       and p.itemcode ='" & Replace(CStr(r("itemcd")), "'", "''") & "' " & _
                "       and p.addedByUser='" & Session("usercd") & "' "
                ds1 = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
                If ds1.Rows.Count > 0 Then
                    For Each r1 In ds1.Rows
                        ' The checks run in order: a total of 0 means nothing was entered.
                        ' Otherwise the total must equal the line qty exactly. For example, qty 5
                        ' with batches of 3 and 2 passes, while 3 alone fails.
                        If CDbl(r1("serialCount")) = 0 Then
                            ShowPopupMessage("Please enter a serial/batch no for item " & _
                            Replace(CStr(r("itemnm")), "'", ""), "No serial/batch no found!")
                            Return False
                        End If
                        If CDbl(r1("serialCount")) <> CDbl(r("qty")) Then
                            ShowPopupMessage("The serial/batch no entered is not equal to the qty of item " & _
                            Replace(r("itemnm"), "'", ""), "Serial/batch no not equal to item qty")
                            Return False
                        End If
                    Next
                    'check duplicate serial
                    If UCase(r("manageItemBy")) = "SERIAL" Then
                        mySql = "select itemCode, serialNo From serialtrans p where p.transno='" & Session("transNo") & "' " & _
                     "       and p.isActive = '1' " & _
                     "       and p.fromModule = 'RP' " & _
                    "       and p.LID ='" & Replace(r("lid"), "'", "''") & "' " & _
                    "       and p.itemcode ='" & Replace(CStr(r("itemcd")), "'", "''") & "' " & _
                    "       and p.addedByUser='" & Session("usercd") & "' "
                        ds2 = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
                        For Each r2 In ds2.Rows
                            Dim ds3 As New DataTable
                            mySql = "select serialNo From OSRI where itemcode ='" & Replace(CStr(r("itemcd")), "'", "''") & "' " & _
                            "       and serialNo ='" & Replace(Replace(CStr(r2("serialNo")), "\", "\\"), "'", "''") & "' "
                            ds3 = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
                            If ds3.Rows.Count > 0 Then
                                ShowPopupMessage("Serial no " & r2("serialNo") & " already exists for item " & _
                                Replace(r("itemnm"), "'", "") & ". Kindly double check if this is correct.", "Serial no does not exists")
                                Return False
                            End If
                        Next
                    End If
                Else
                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                    Return False
                End If

            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Looks up OSRI rows for the trimmed item code, joined to item master data, with the same
    ''' backslash-then-quote escaping. The loop exits on its first row without reading any column.
    ''' </summary>
    Public Sub GetItem(mItemCode As String)
        Dim ds As New DataTable
        Dim mySql As String = ""
        Dim dB As New BasePage
        mySql = "SELECT " & _
        " o.itemcode, " & _
        "        i.itmnme, " & _
        "        i.onhold, " & _
        "        o.`status`, " & _
        "        i.invntitem, " & _
        "        i.itmsgrpcod, " & _
        "        i.itmsgrpnam, " & _
        "        i.firmname " & _
        "FROM osri o Left Join item i on i.itmcode=o.itemcode where o.itemcode='" & Replace(Replace(Trim(mItemCode), "\", "\\"), "'", "''") & "' "
        ds = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
        If ds.Rows.Count = 0 Then
        Else
            For Each r In ds.Rows
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as GetItem, but matched on OSRI serialNo instead of item code.
    ''' </summary>
    Public Sub GetItemBySerial(serialNo As String)
        Dim ds As New DataTable
        Dim mySql As String = ""
        Dim dB As New BasePage
        mySql = "SELECT " & _
        " o.itemcode, " & _
        "        i.itmnme, " & _
        "        i.onhold, " & _
        "        o.`status`, " & _
        "        i.invntitem, " & _
        "        i.itmsgrpcod, " & _
        "        i.itmsgrpnam, " & _
        "        i.firmname " & _
        "FROM osri o Left Join item i on i.itmcode=o.itemcode where o.serialNo='" & Replace(Replace(Trim(serialNo), "\", "\\"), "'", "''") & "' "
        ds = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
        If ds.Rows.Count = 0 Then
        Else
            For Each r In ds.Rows
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the numeric last six characters of every transNo in this branch's header table, takes
    ''' the largest, and adds one. For example, if the largest is RP-B01-000041, the result is
    ''' RP-B01-000042. If the branch has no headers, ifnull gives 0 and the result ends in 000001.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim ds As New DataTable
        Dim mySql As String = ""
        Dim dB As New BasePage
        mySql = "SELECT " & _
       " ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
       " FROM receiptfromproductionh where brcode='" & Session("brcode") & "'"
        ds = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
        Dim mTrans As Long = 0
        For Each r In ds.Rows
            mTrans = CLng(r("MaxTrans"))
            Exit For
        Next
        Return "RP-" & Session("brcode") & "-" & (CLng(mTrans) + 1).ToString().PadLeft(6, "0"c)
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("ReceiptFromProductionListForm.aspx")
    End Sub

    ''' <summary>
    ''' The clicked LinkButton's CommandArgument holds the item code. Every list line with that code
    ''' for this transNo and user is removed, then the matching RP serialtrans rows, so no serial
    ''' entries remain for a deleted line.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mySql As String = ""
        Dim dB As New BasePage
        Dim mArg As String = TryCast(sender, LinkButton).CommandArgument

        'DELETE ITEM FROM LIST
        mySql = "Delete From receiptfromproductionl Where itemcd='" & Replace(Trim(mArg), "'", "''") & "' " & _
        "      and transno='" & Session("transNo") & "'" & _
        "      and addedByUser = '" & Session("usercd") & "' "
        dB.RunSQL(mySql, CStr(Session("dbName")))

        'DELETE SERIAL 
        mySql = "Delete From serialtrans Where itemcode='" & Replace(Trim(mArg), "'", "''") & "' " & _
        "      and fromModule='RP'" & _
        "      and transno='" & Session("transNo") & "'" & _
        "      and addedByUser = '" & Session("usercd") & "' "
        dB.RunSQL(mySql, CStr(Session("dbName")))

        ' The header text boxes are stored in session before redirecting to the same URL. The
        ' redirect starts a fresh request, and GetSession can refill the fields from these keys.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Single quotes are stripped from the message (not the heading) before both are
    ''' JavaScript-encoded. Because the block is registered under the fixed key "Alert", only the
    ''' first message registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page,
                                              GetType(Page),
                                              "Alert",
                                              "AlertMessage('" & HttpUtility.JavaScriptStringEncode(Replace(message, "'", "")) & "', '" & HttpUtility.JavaScriptStringEncode(messageHeading) & "');",
                                              True)
    End Sub

    ''' <summary>
    ''' Clearing transNo first puts the page into draft mode, which ValidateFields and DeleteRecord
    ''' rely on to select lines with transno ''. The generated number is only displayed here. Post
    ''' and Cancel are shown, Print and Add New are hidden, and Apply Changes is enabled, so posting
    ''' is blocked until changes are applied.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()
        EnableFields(True)
        ' Month-first format, matching the '%m/%d/%Y' format used for dates in the product search
        ' results.
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        'displaySearchLink
        lnkSearch.Style.Item("display") = "inline"
    End Sub


    ''' <summary>
    ''' Blanks the three header keys shared by SaveSession and GetSession, so a new receipt does not
    ''' inherit the previous one's production order or product.
    ''' </summary>
    Public Sub InitializeSession()
        Session("productionOrder") = ""
        Session("product") = ""
        Session("productNo") = ""
    End Sub

    Public Sub GetSession()
        txtProductionOrder.Text = CStr(Session("productionOrder"))
        txtProduct.Text = CStr(Session("product"))
        txtProductCode.Text = CStr(Session("productNo"))
    End Sub

    Public Sub SaveSession()
        Session("productionOrder") = Trim(txtProductionOrder.Text)
        Session("product") = Trim(txtProduct.Text)
        Session("productNo") = txtProductCode.Text
    End Sub

    ''' <summary>
    ''' Lists production orders whose product name contains the search text. The results are bound
    ''' to gvProductList, and ShowSearchProduct is registered to open the popup when the postback
    ''' returns.
    ''' </summary>
    Protected Sub btnSearchProduct_Click(sender As Object, e As EventArgs) Handles btnSearchProduct.Click
        Dim ds As New DataTable
        Dim dB As New BasePage
        Dim mySql As String = ""
        ' The backslash becomes four inside the SQL text. MySQL string parsing halves that to two,
        ' and LIKE then treats the pair as one literal backslash. Quotes are doubled as elsewhere.
        mySql = "select i.itmnme as product, " & _
        "       p.transNo, " & _
        "       p.productNo, " & _
        "       p.productionType, " & _
        "       date_format(p.transdate,'%m/%d/%Y') as transdate From productionorderh P  Left Join Item i on p.productNo = i.itmcode " & _
        " where i.itmnme like '%" & Replace(Replace(Trim(txtSearchProduct.Text), "\", "\\\\"), "'", "''") & "%' " & _
        "       and (/*p.`productionStat` = 'Planned' or*/ p.`productionStat` = 'Released') Order by product "
        ds = dB.GetSQLQuery(mySql, CStr(Session("dbName")))
        gvProductList.DataSource = ds
        gvProductList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup",
        "ShowSearchProduct();", True)
    End Sub


End Class
