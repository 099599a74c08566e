' Posts a sales order for the SalesOrderForm page. It picks or confirms a document number, writes
' the header and its lines inside one serializable MySQL transaction, and for newly posted
' non-Service orders adds to committed stock and draws down the quotation lines the order was
' copied from. Control runs from number generation into a loop that re-checks the number, then
' into either an update path (Open orders and numbered drafts) or an insert path (new orders and
' unnumbered drafts). Custom-field rows become extra column assignments whose @udfN parameters
' share one command with the fixed header parameters. The session values dbName, brcode and usercd
' and the form's controls feed every statement. A success reloads the form as a read-only Open
' document, while a validation stop or a rolled-back exception puts the earlier number back in
' transNo.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports Newtonsoft.Json



Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' transNo is both input and output. For an Open document it arrives as the existing number.
    ''' For Draft or New it is replaced by a generated one. On return it holds the posted number, or
    ''' the earlier number if the save stopped.
    ''' </summary>
    Sub PostDocument(ByRef transNo As String)
        Dim consString As String
        ' The BasePage instance is used here only to obtain the connection.
        Dim helaperObj As New BasePage
        Dim sql As String = ""
        ' dtItem is reused for the results of every lookup below. Only the row of the moment
        ' matters.
        Dim dtItem As New DataTable
        ' True means the number still has to be checked, so the loop below keeps going. It turns
        ' False only once an unused number is found.
        Dim isNewTransNo As Boolean = True
        Dim sqlConnection1 As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim trans As MySqlTransaction
        ' da is rebuilt around cmd for each query. Only the last adapter created is disposed at
        ' the end.
        Dim da As New MySqlDataAdapter
        ' ds1 is filled once, with the posted lines that drive the stock updates.
        Dim ds1 As New DataSet
        Dim maxTransNo As Long = 0

        consString = Session("dbName")
        sqlConnection1 = helaperObj.GetConnection(consString)
        sqlConnection1.Open()
        ' Every read and write of this save shares one serializable transaction. Nothing reaches
        ' the database unless the commit further down is reached.
        trans = sqlConnection1.BeginTransaction(IsolationLevel.Serializable)
        ' This outer Try has only a Finally. An exception thrown during number generation is not
        ' caught here, so it goes back to the caller after the connection is closed.
        Try
        ' cmd is bound to the connection and transaction once. Every later statement reuses it and
        ' changes only its text and parameters, so all of them run inside the same transaction.
        With cmd
            .Connection = sqlConnection1
            .Transaction = trans
        End With

        ''GENERATE DOC NO
        If (Trim(lblStatus.Text) = "Draft") Or (Trim(lblStatus.Text) = "New") Then
            Dim ds As New DataSet
            ' right(transNo,6) cast to unsigned reads the numeric suffix. For "SO-B1-000041" it
            ' gives 41. ifnull turns a branch with no orders into 0, so the first number generated
            ' ends in 000001.
            sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM salesorderh where brcode=@brcode"

            With cmd
                .CommandText = sql
                .CommandTimeout = 360
                .Parameters.Clear()
                .Parameters.AddWithValue("@brcode", Session("brcode"))
            End With
            da = New MySqlDataAdapter(cmd)
            da.Fill(ds)
            dtItem = ds.Tables(0)

            For Each r As DataRow In dtItem.Rows
                ' The aggregate returns one row, so Exit For simply takes that row's value.
                maxTransNo = r("MaxTrans")
                Exit For
            Next
            ' Example: with branch code B1 and a max of 41, the result is "SO-B1-000042". PadLeft
            ' only pads and never truncates. A value above 999999 therefore stays seven digits
            ' long, while the max query reads only the last six.
            transNo = "SO-" & Session("brcode") & "-" & (maxTransNo + 1).ToString.PadLeft(6, "0")
        End If

        ' Each pass looks the number up in salesorderh. Any number already present, including one
        ' passed in unchanged, is replaced by the branch max plus one and looked up again. The
        ' save itself runs once, on the pass that finds the number unused.
        While isNewTransNo = True

            Dim a As New DataSet
            sql = "Select * From salesorderh where transNo = @transNo"
            With cmd
                .CommandText = sql
                .CommandTimeout = 360
                .Parameters.Clear()
                .Parameters.AddWithValue("@transNo", Trim(transNo))
            End With
            da = New MySqlDataAdapter(cmd)
            da.Fill(a)
            dtItem = a.Tables(0)
            ' A hit means the number is taken, so a fresh max-plus-one is computed the same way as
            ' above.
            If dtItem.Rows.Count > 0 Then
                isNewTransNo = True
                Dim ds3 As New DataSet

                sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM salesorderh where brcode=@brcode"

                With cmd
                    .CommandText = sql
                    .CommandTimeout = 360
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@brcode", Session("brcode"))
                End With
                da = New MySqlDataAdapter(cmd)
                da.Fill(ds3)
                dtItem = ds3.Tables(0)

                For Each r As DataRow In dtItem.Rows
                    maxTransNo = r("MaxTrans")
                    Exit For
                Next
                transNo = "SO-" & Session("brcode") & "-" & (maxTransNo + 1).ToString.PadLeft(6, "0")
            Else
                ' Setting this to False makes the loop end after this pass, whether the save below
                ' commits, returns early or fails.
                isNewTransNo = False
                ' The caller passes txtTransNo.Text, which takes transNo back on return, so a save
                ' that stops or rolls back hands this earlier number back.
                Dim prevTransNo As String = txtTransNo.Text
                ' This inner Try covers the whole save. Its Catch rolls back every write made in
                ' the pass.
                Try

                    ' The update path runs for a Draft that already has a number or for an Open
                    ' document. A New document, or a Draft with a blank number, takes the insert
                    ' path.
                    If (Trim(lblStatus.Text) = "Draft" And Trim(txtTransNo.Text) <> "") Or Trim(lblStatus.Text = "Open") Then

                        Dim updateUDF As String = ""
                        Dim udfIndex As Integer = 0
                        Dim dtUDF As New DataTable
                        ' The parameters are cleared before the custom-field parameters are added.
                        ' The header parameters are appended later without clearing, so both sets
                        ' travel on the same command.
                        cmd.Parameters.Clear()
                        ' Each row read here supplies dataType, validationType, aliasID and descr.
                        ' aliasID names both the column U_<aliasID> and the control that holds its
                        ' value.
                        dtUDF = CustomFields(g_TableName)
                        For Each drUDF As DataRow In dtUDF.Rows
                            If drUDF.Item("dataType") = "A" Then
                                Select Case drUDF.Item("validationType")
                                    Case "N"
                                        ' Text values come from a TextBox named "txtU_" plus
                                        ' aliasID in pnlUDF. If TryCast finds no such control it
                                        ' yields Nothing, and reading .Text then throws. The Catch
                                        ' below handles that by rolling back.
                                        Dim Ux As System.Web.UI.WebControls.TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.TextBox)

                                        If Trim(updateUDF) = "" Then
                                            ' Each fragment ends with a comma so the whole string
                                            ' can sit directly before the fixed dtLastModified
                                            ' assignment. Example: an A/V field "Color" and an N/N
                                            ' field "Weight" give "U_Color = @udf0,U_Weight =
                                            ' @udf1,".
                                            updateUDF = "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ","
                                        Else
                                            updateUDF += "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ","
                                        End If
                                        cmd.Parameters.AddWithValue("@udf" & udfIndex, Trim(Ux.Text))
                                        ' udfIndex advances only when a parameter is added. This
                                        ' keeps the @udfN names in step with the parameters
                                        ' attached.
                                        udfIndex += 1
                                    Case "V"
                                        ' Dropdown-validated fields read the selected value of a
                                        ' DropDownList named "cboU_" plus aliasID.
                                        Dim Ux As System.Web.UI.WebControls.DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.DropDownList)
                                        If Trim(updateUDF) = "" Then
                                            updateUDF = "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ","
                                        Else
                                            updateUDF += "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ","
                                        End If
                                        cmd.Parameters.AddWithValue("@udf" & udfIndex, Trim(Ux.SelectedValue))
                                        udfIndex += 1
                                End Select
                            ElseIf drUDF.Item("dataType") = "N" Then
                                Select Case drUDF.Item("validationType")
                                    Case "N"
                                        Dim Ux As System.Web.UI.WebControls.TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.TextBox)
                                        ' A numeric field must pass IsNumeric before CDbl.
                                        ' Otherwise the user sees the field's description and the
                                        ' save stops.
                                        If IsNumeric(Ux.Text) Then
                                            If Trim(updateUDF) = "" Then
                                                updateUDF = "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ","
                                            Else
                                                updateUDF += "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ","
                                            End If
                                            cmd.Parameters.AddWithValue("@udf" & udfIndex, CDbl(Ux.Text))
                                            udfIndex += 1
                                        Else
                                            ' Single quotes are stripped from the description
                                            ' before it is shown.
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDF.Item("descr"), "'", ""), "Invalid entry")
                                            ' Nothing written in this pass has been committed yet.
                                            ' Putting the earlier number back lets the caller's
                                            ' field keep the value it had.
                                            transNo = prevTransNo
                                            Return
                                        End If
                                    Case "V"
                                        Dim Ux As System.Web.UI.WebControls.DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.DropDownList)
                                        If IsNumeric(Ux.SelectedValue) Then
                                            If Trim(updateUDF) = "" Then
                                                updateUDF = "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ", "
                                            Else
                                                updateUDF += "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ", "
                                            End If
                                            cmd.Parameters.AddWithValue("@udf" & udfIndex, CDbl(Ux.SelectedValue))
                                            udfIndex += 1
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDF.Item("descr"), "'", ""), "Invalid entry")
                                            transNo = prevTransNo
                                            Return
                                        End If
                                End Select

                            ElseIf drUDF.Item("dataType") = "D" Then
                                Dim Ux As System.Web.UI.WebControls.TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.TextBox)
                                ' A blank date becomes a literal null with no parameter and no
                                ' index step. Example: a blank "Due" between two filled fields
                                ' gives "... = @udf0,U_Due = null,... = @udf1,".
                                If Ux.Text.Trim = "" Then
                                    updateUDF += "U_" & drUDF.Item("aliasID") & " = null,"
                                Else
                                    updateUDF += "U_" & drUDF.Item("aliasID") & " = @udf" & udfIndex & ","
                                    ' Non-blank dates are passed as the trimmed text, exactly as
                                    ' entered.
                                    cmd.Parameters.AddWithValue("@udf" & udfIndex, Trim(Ux.Text))
                                    udfIndex += 1

                                End If
                            End If
                        Next

                        ' An Open document is matched by its own number in transNo, and transNo is
                        ' set to that same value. Its posted number therefore stays as it was.
                        If lblStatus.Text = "Open" Then
                            ' Status is always set to 'Open'. U_ForPicking becomes 'Y' only when
                            ' the user's departmentCode in users is 'SERV', and 'N' otherwise.
                            sql = "Update salesorderh Set " & _
                                  "    transNo = @docNo, " & _
                                  "    brcode = @brcode, " & _
                            "   status = 'Open', " & _
                            "   transDate = @transDate, " & _
                            "   deliveryDate = @deliveryDate, " & _
                            "   documentDate = @documentDate, " & _
                            "   customercode = @customercode, " & _
                            "   doctype = @doctype, " & _
                            "   customerRefNo = @customerRefNo, " & _
                            "   remarks = @remarks, " & _
                            "   totalBeforeDiscount = @totalBeforeDiscount, " & _
                            "   discount = @discount, " & _
                            "   freight = @freight, " & _
                            "   tax = @tax, " & _
                            "   totalPaymentDue = @totalPaymentDue, " & _
                            "   salesPerson = @salesPerson, " & _
                            "   paymentTerms = @paymentTerms, " & _
                            "   currencyCode = @currencyCode, " & _
                            "   exchangerate = @exchangerate, " & _
                            updateUDF & _
                            "   dtLastModified  = now(), " & _
                            "   lastModifiedByUser = @usercd, " & _
                            "   shipToAddress = @shipToAddress, " & _
                            "   billToAddress = @billToAddress, " & _
                            "   discountPercentage = @discountPercentage, " & _
                            "   childBP = @childBP, " & _
                            "   U_ForPicking =  CASE WHEN (SELECT departmentCode " & _
                                                "                              FROM users WHERE usercd = @usercd) = 'SERV' THEN 'Y' " & _
                                                "                   ELSE 'N' END " & _
                            " where transNo = @docNo "
                        Else
                            ' A numbered draft is matched by draftNo equal to the number on
                            ' screen, and its transNo column receives the newly generated number.
                            sql = "Update salesorderh Set " & _
                                  "    transNo = @transNo, " & _
                                  "    brcode = @brcode, " & _
                            "   status = 'Open', " & _
                            "   transDate = @transDate, " & _
                            "   deliveryDate = @deliveryDate, " & _
                            "   documentDate = @documentDate, " & _
                            "   customercode = @customercode, " & _
                            "   doctype = @doctype, " & _
                            "   customerRefNo = @customerRefNo, " & _
                            "   remarks = @remarks, " & _
                            "   totalBeforeDiscount = @totalBeforeDiscount, " & _
                            "   discount = @discount, " & _
                            "   freight = @freight, " & _
                            "   tax = @tax, " & _
                            "   totalPaymentDue = @totalPaymentDue, " & _
                            "   salesPerson = @salesPerson, " & _
                            "   paymentTerms = @paymentTerms, " & _
                            "   currencyCode = @currencyCode, " & _
                            "   exchangerate = @exchangerate, " & _
                            updateUDF & _
                            "   dtLastModified  = now(), " & _
                            "   lastModifiedByUser = @usercd, " & _
                            "   shipToAddress = @shipToAddress, " & _
                            "   billToAddress = @billToAddress, " & _
                            "   discountPercentage = @discountPercentage, " & _
                            "   childBP = @childBP, " & _
                            "   U_ForPicking =  CASE WHEN (SELECT departmentCode " & _
                                                "                              FROM users WHERE usercd = @usercd) = 'SERV' THEN 'Y' " & _
                                                "                   ELSE 'N' END " & _
                            " where draftNo = @docNo "
                        End If
                        ' Both @transNo and @docNo are added in either case. The Open statement
                        ' refers only to @docNo, which is the number still shown on the form.
                        With cmd
                            .CommandText = sql
                            .CommandType = CommandType.Text
                            .Parameters.AddWithValue("@transNo", transNo)
                            .Parameters.AddWithValue("@docNo", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", Session("brcode"))
                            ' CDate parses the date text. Text it cannot parse throws, and the
                            ' Catch below rolls everything back.
                            .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            .Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            ' CDbl on an empty or non-numeric total also throws into the Catch
                            ' rather than saving a zero.
                            .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                            .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                            .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                            .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                            .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            .Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                            .Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                            .Parameters.AddWithValue("@discountPercentage", CDbl(txtDiscountPercentage.Text))
                            .Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                            .ExecuteNonQuery()
                        End With

                        ' The lines of an Open document are left as they are. Only its header is
                        ' rewritten.
                        If lblStatus.Text = "Open" Then

                        Else
                            ' The draft's lines move from the draft number to the posted number.
                            ' openqty starts equal to qty and each line is marked POSTED. Only
                            ' lines of this branch and user are touched.
                            sql = "Update salesorderl set " & _
                            "    transNo = @transNo, " & _
                            "    openqty=qty, " & _
                            "    lnstatus='POSTED'" & _
                            " where transno=@docNo" & _
                            "        and brcode=@brcode" & _
                            "       and usercd=@usercd"

                            With cmd
                                .CommandText = sql
                                .CommandType = CommandType.Text
                                ' Clearing here is needed because the header parameters with the
                                ' same names are still attached.
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transNo", transNo)
                                .Parameters.AddWithValue("@docNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@brcode", Session("brcode"))
                                .Parameters.AddWithValue("@usercd", Session("usercd"))
                                .ExecuteNonQuery()
                            End With
                        End If

                    Else
                        ''INSERT NEW HERE

                        Dim insertUDF As String = ""
                        ' valueUDF is built in step with insertUDF. Each column named in one list
                        ' gets exactly one value in the other, in the same order.
                        Dim valueUDF As String = ""
                        Dim udfIndex As Integer = 0
                        Dim dtUDF As New DataTable
                        cmd.Parameters.Clear()
                        ' The custom fields are built the same way as in the update path. Here
                        ' they become a column list and a value list instead of assignments.
                        dtUDF = CustomFields(g_TableName)
                        For Each drUDF As DataRow In dtUDF.Rows
                            ' Only the types handled below (D, or A or N validated N or V) get a column.
                            If drUDF.Item("dataType") = "D" OrElse ((drUDF.Item("dataType") = "A" OrElse drUDF.Item("dataType") = "N") AndAlso (drUDF.Item("validationType") = "N" OrElse drUDF.Item("validationType") = "V")) Then
                                ' Column names end with a comma so the list can sit directly
                                ' before dtAdded.
                                If Trim(insertUDF) = "" Then
                                    insertUDF = "U_" & drUDF.Item("aliasID") & ","
                                Else
                                    insertUDF += "U_" & drUDF.Item("aliasID") & ","
                                End If
                            End If
                            If drUDF.Item("dataType") = "A" Then
                                Select Case drUDF.Item("validationType")
                                    Case "N"
                                        Dim Ux As System.Web.UI.WebControls.TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.TextBox)

                                        If Trim(valueUDF) = "" Then
                                            valueUDF = "@udf" & udfIndex & ","
                                        Else
                                            valueUDF += "@udf" & udfIndex & ","
                                        End If
                                        cmd.Parameters.AddWithValue("@udf" & udfIndex, Trim(Ux.Text))
                                        udfIndex += 1
                                    Case "V"
                                        Dim Ux As System.Web.UI.WebControls.DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.DropDownList)
                                        If Trim(valueUDF) = "" Then
                                            ' Both branches append the same text. A first entry
                                            ' and a later one are written alike.
                                            valueUDF += "@udf" & udfIndex & ","
                                        Else
                                            valueUDF += "@udf" & udfIndex & ","
                                        End If
                                        cmd.Parameters.AddWithValue("@udf" & udfIndex, Trim(Ux.SelectedValue))
                                        udfIndex += 1
                                End Select
                            ElseIf drUDF.Item("dataType") = "N" Then
                                Select Case drUDF.Item("validationType")
                                    Case "N"
                                        Dim Ux As System.Web.UI.WebControls.TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.TextBox)
                                        If IsNumeric(Ux.Text) Then
                                            If Trim(valueUDF) = "" Then
                                                valueUDF += "@udf" & udfIndex & ","
                                            Else
                                                valueUDF += "@udf" & udfIndex & ","
                                            End If
                                            cmd.Parameters.AddWithValue("@udf" & udfIndex, CDbl(Ux.Text))
                                            udfIndex += 1
                                        Else
                                            ' The same numeric check as in the update path, with
                                            ' the same early stop and restored number.
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDF.Item("descr"), "'", ""), "Invalid entry")
                                            transNo = prevTransNo
                                            Return
                                        End If
                                    Case "V"
                                        Dim Ux As System.Web.UI.WebControls.DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.DropDownList)
                                        If IsNumeric(Ux.SelectedValue) Then
                                            If Trim(valueUDF) = "" Then
                                                valueUDF += "@udf" & udfIndex & ", "
                                            Else
                                                valueUDF += "@udf" & udfIndex & ", "
                                            End If
                                            cmd.Parameters.AddWithValue("@udf" & udfIndex, CDbl(Ux.SelectedValue))
                                            udfIndex += 1
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDF.Item("descr"), "'", ""), "Invalid entry")
                                            transNo = prevTransNo
                                            Return
                                        End If

                                End Select

                            ElseIf drUDF.Item("dataType") = "D" Then
                                Dim Ux As System.Web.UI.WebControls.TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF.Item("aliasID")), System.Web.UI.WebControls.TextBox)

                                If Ux.Text.Trim = "" Then
                                    ' A blank date is written as a literal null with no parameter,
                                    ' matching its column in insertUDF.
                                    valueUDF += " null,"
                                Else
                                    valueUDF += "@udf" & udfIndex & ","
                                    cmd.Parameters.AddWithValue("@udf" & udfIndex, Trim(Ux.Text))
                                    udfIndex += 1
                                End If
                            End If
                        Next

                        ' The new header is always inserted as 'Open'. dtAdded comes from now(),
                        ' and U_ForPicking uses the same 'SERV' department test as the updates.
                        sql = "Insert Into salesorderh ( " & _
                                    "transno, " & _
                                    " brcode, " & _
                                    " status, " & _
                                    " transDate, " & _
                                    " deliveryDate, " & _
                                    " documentDate, " & _
                                    " customercode, " & _
                                    " doctype, " & _
                                    " customerRefNo, " & _
                                    " remarks, " & _
                                    " totalBeforeDiscount, " & _
                                    " discount, " & _
                                    " freight, " & _
                                    " tax, " & _
                                    " totalPaymentDue, " & _
                                    " salesPerson, " & _
                                    " paymentTerms, " & _
                                    " currencyCode, " & _
                                    " exchangerate, " & _
                                    insertUDF & _
                                    " dtAdded, " & _
                                    " addedByuser, " & _
                                    " U_ForPicking, " & _
                                    " shipToAddress, " & _
                                    " billToAddress, " & _
                                    " discountPercentage, " & _
                                    " childBP " & _
                                    " ) " & _
                            "Values ( " & _
                                " @transNo, " & _
                                " @brcode, " & _
                                " 'Open', " & _
                                " @transDate, " & _
                                " @deliveryDate, " & _
                                " @documentDate, " & _
                                " @customercode, " & _
                                " @doctype, " & _
                                " @customerRefNo, " & _
                                " @remarks, " & _
                                " @totalBeforeDiscount, " & _
                                " @discount, " & _
                                " @freight, " & _
                                " @tax, " & _
                                " @totalPaymentDue, " & _
                                " @salesPerson, " & _
                                " @paymentTerms, " & _
                                " @currencyCode, " & _
                                " @exchangerate, " & _
                                valueUDF & _
                                " now(), " & _
                                " @usercd, " & _
                                " CASE WHEN (SELECT departmentCode " & _
                                "            FROM users WHERE usercd = @usercd) = 'SERV' THEN 'Y' " & _
                                "      ELSE 'N' END, " & _
                                " @shipToAddress, " & _
                                " @billToAddress, " & _
                                " @discountPercentage, " & _
                                " @childBP " & _
                                " ) "

                        With cmd
                            .CommandText = sql
                            .CommandType = CommandType.Text
                            ' Most values are bound exactly as in the update statement. The number
                            ' is trimmed and brcode comes from the session.
                            .Parameters.AddWithValue("@transNo", Trim(transNo))
                            .Parameters.AddWithValue("@brcode", Session("brcode"))
                            .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            .Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                            .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                            .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                            .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                            .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            .Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                            .Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                            .Parameters.AddWithValue("@discountPercentage", CDbl(txtDiscountPercentage.Text))
                            .Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                            .ExecuteNonQuery()
                        End With


                        ' Lines still being entered are staged with an empty transno and lnstatus
                        ' for the branch and user. This update claims all of them for the new
                        ' number, sets openQty to qty and marks them POSTED.
                        sql = "Update salesorderl set " & _
                        "    transno=@transNo, " & _
                        "    openQty=qty, " & _
                        "    lnstatus='POSTED'" & _
                        " where transno=''" & _
                        "        and lnstatus=''" & _
                        "        and brcode=@brcode" & _
                        "       and usercd=@usercd"

                        With cmd
                            .CommandText = sql
                            .CommandType = CommandType.Text
                            ' Cleared because the header parameters would otherwise still be
                            ' attached.
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transNo", Trim(transNo))
                            .Parameters.AddWithValue("@brcode", Session("brcode"))
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .ExecuteNonQuery()
                        End With

                    End If

                    ' An Open document skips the stock and quotation steps. Stock commitments are
                    ' therefore counted only when a document is first posted from Draft or New.
                    If lblStatus.Text = "Open" Then


                    Else

                        ' The posted number is shown before the stock steps run. If a later step
                        ' throws, the transaction is rolled back and the earlier number is put
                        ' back on the screen.
                        txtTransNo.Text = transNo

                        ' Orders of doc type "Service" post without touching stock or quotations.
                        If cboDocType.SelectedValue <> "Service" Then
                            Dim dtItemFromQuotation As New DataTable
                            Dim dtItemFromQuotationCheck As New DataTable
                            ' Only lines with qty above zero are read. ifnull gives empty text for
                            ' a missing source or warehouse and '1' for a missing itemsperunit.
                            sql = " Select qty, unitprice, " & _
                                  "        t.serNo, " & _
                                  "        ifnull(t.basedFrom,'') as basedFrom, " & _
                                  "        ifnull(t.basedTransNo,'') as basedTransNo, " & _
                                  "        ifnull(t.wrhse,'') as wrhse, " & _
                                  "        ifnull(t.itemsperunit,'1') as itemsperunit, " & _
                                  "        t.itemcd " & _
                                  " From salesorderl t   where transno=@transNo" & _
                                  "    And qty > 0 "
                            With cmd
                                .CommandText = sql
                                .CommandTimeout = 360
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transNo", Trim(transNo))
                            End With
                            ' The lines are read inside the same transaction, so they include the
                            ' rows just moved to the posted number.
                            da = New MySqlDataAdapter(cmd)
                            da.Fill(ds1)
                            dtItemFromQuotation = ds1.Tables(0)


                            For Each row As DataRow In dtItemFromQuotation.Rows
                                ' itemsperunit converts line quantities into stock units for the
                                ' stock figures. It is not applied to the quotation draw-down
                                ' below.
                                Dim itemsperunit As Double = row("itemsperunit")
                                ''DO INVENTORY UPDATE
                                Dim ds2 As New DataSet

                                ' This checks whether the item already has a stock row for this
                                ' branch and warehouse.
                                sql = " Select itemcode " & _
                                    " From itemBranch  " & _
                                    " where itemcode=@itemcode " & _
                                    "   and brcode =@brcode " & _
                                    "   and warehouse =@warehouse "
                                With cmd
                                    .CommandText = sql
                                    .CommandTimeout = 360
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@itemcode", Trim(row("itemcd")))
                                    .Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                                    .Parameters.AddWithValue("@warehouse", Trim(row("wrhse")))
                                End With
                                da = New MySqlDataAdapter(cmd)
                                da.Fill(ds2)
                                dtItemFromQuotationCheck = ds2.Tables(0)
                                ' A missing row is created with onHand and onOrder at 0, stat '1',
                                ' and isComitted already holding this line's quantity.
                                If dtItemFromQuotationCheck.Rows.Count = 0 Then
                                    sql = "Insert into itemBranch ( " & _
                                            "itemcode, " & _
                                            " brcode, " & _
                                            " warehouse, " & _
                                            " onHand, " & _
                                            " isComitted, " & _
                                            " onOrder, " & _
                                            " stat " & _
                                            " ) " & _
                                        "Values ( " & _
                                            " @itemcode, " & _
                                            " @brcode, " & _
                                            " @warehouse, " & _
                                            " '0', " & _
                                            " @isComitted, " & _
                                            " '0', " & _
                                            " '1' " & _
                                            " ) "
                                    With cmd
                                        .CommandText = sql
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@itemcode", Trim(row("itemcd")))
                                        .Parameters.AddWithValue("@brcode", Session("brcode"))
                                        .Parameters.AddWithValue("@warehouse", row("wrhse"))
                                        ' Example: qty 3 with itemsperunit 12 commits 36 units.
                                        .Parameters.AddWithValue("@isComitted", row("qty") * itemsperunit)
                                        .ExecuteNonQuery()
                                    End With
                                Else
                                    ' For an existing row, this line's stock quantity is added to
                                    ' the branch and warehouse commitment.
                                    sql = "Update itemBranch set " & _
                                          " isComitted = (isComitted + @qty) " & _
                                          " where itemcode=@itemcode " & _
                                          "   and brcode =@brcode " & _
                                          "   and warehouse =@warehouse "
                                    With cmd
                                        .CommandText = sql
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@qty", row("qty") * itemsperunit)
                                        .Parameters.AddWithValue("@itemcode", Trim(row("itemcd")))
                                        .Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                                        .Parameters.AddWithValue("@warehouse", Trim(row("wrhse")))
                                        .ExecuteNonQuery()
                                    End With
                                End If

                                ' The item-wide commitment rises by the same amount. unitPrice is
                                ' overwritten with this line's price, so the last line processed
                                ' for an item sets it.
                                sql = "Update item set " & _
                                      "    isComitted = (isComitted + @qty), " & _
                                      "   unitPrice = @unitPrice " & _
                                      " where itmcode=@itemcode "
                                With cmd
                                    .CommandText = sql
                                    .CommandType = CommandType.Text
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@qty", row("qty") * itemsperunit)
                                    .Parameters.AddWithValue("@unitPrice", row("unitprice"))
                                    .Parameters.AddWithValue("@itemcode", Trim(row("itemcd")))
                                    .ExecuteNonQuery()
                                End With

                                ' Only lines copied from a sales quotation ("SQ") draw down their
                                ' source.
                                If row("basedFrom") = "SQ" Then
                                    'UPDATE BASED QTY
                                    sql = "Update salesQuotationl set " & _
                                          "    openQty = (openQty - @qty) " & _
                                          " where itemcd=@itemcode " & _
                                          "   and transNo =@basedTransNo"
                                    ' Every line of the source quotation with this item loses the
                                    ' order line's qty, without the itemsperunit factor.
                                    With cmd
                                        .CommandText = sql
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@qty", row("qty"))
                                        .Parameters.AddWithValue("@itemcode", Trim(row("itemcd")))
                                        .Parameters.AddWithValue("@basedTransNo", Trim(row("basedTransNo")))
                                        .ExecuteNonQuery()
                                    End With

                                    'UPDATE If fully copied
                                    sql = "Update salesQuotationl set " & _
                                          "    openQty = 0 " & _
                                          " where itemcd=@itemcode " & _
                                          "   and transNo =@basedTransNo " & _
                                          "  and openQty < 0 "

                                    ' Negative open quantities are clamped to zero. Example:
                                    ' openQty 2 minus qty 3 gives -1, which becomes 0.
                                    With cmd
                                        .CommandText = sql
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@itemcode", Trim(row("itemcd")))
                                        .Parameters.AddWithValue("@basedTransNo", Trim(row("basedTransNo")))
                                        .ExecuteNonQuery()
                                    End With

                                    ' The quotation header becomes 'Closed' when its lines' open
                                    ' quantities sum to zero, and stays 'Open' otherwise.
                                    ' dtClosed, closedByuser and closedFromModule are written
                                    ' whenever the header was not already Closed, even if it stays
                                    ' Open.
                                    sql = "Update salesQuotationh set " & _
                                          "   `status` = (Case ifnull((Select sum(openQty) " & _
                                          "                           From salesQuotationl  " & _
                                          "                            Where TransNo = @basedTransNo),0) " & _
                                          "                   When 0 then 'Closed' " & _
                                          "                   Else 'Open' " & _
                                          "              End), " & _
                                          "   dtClosed = now(), " & _
                                          "   closedByuser = @usercd, " & _
                                          "   closedFromModule = 'Sales Order' " & _
                                          " where transNo =@basedTransNo " & _
                                          "   and `status` <> 'Closed' "

                                    With cmd
                                        .CommandText = sql
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@basedTransNo", Trim(row("basedTransNo")))
                                        .Parameters.AddWithValue("@usercd", Session("usercd"))
                                        .ExecuteNonQuery()
                                    End With
                                End If
                            Next
                        End If

                    End If

                    ' Everything above becomes permanent only here. Any exception before this
                    ' point leaves the database unchanged through the rollback in the Catch.
                    trans.Commit()
                    ' After the commit the adapter and command are disposed and the connection is
                    ' closed before the form is refreshed.
                    da.Dispose()
                    cmd.Dispose()
                    sqlConnection1.Close()


                    ' For a document posted from Draft or New, the committed number is shown and
                    ' editing is offered.
                    If lblStatus.Text = "Open" Then

                    Else

                        txtTransNo.Text = transNo

                        btnEdit.Visible = True

                    End If
                    ' The form becomes read-only after posting.
                    EnableFields(False)

                    txtTransNo.Enabled = False 'disable transno
                    txtTransDate.Enabled = False 'disable transdate

                    ' The label is set to Open before the reloads below, so every later status
                    ' check sees Open.
                    lblStatus.Text = "Open"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()

                    btnPost.Visible = False
                    btnCancel.Visible = False
                    ' The label was just set to Open, so this test passes and the print button is
                    ' enabled.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If

                    btnClose.Visible = True
                    btnSaveAsDraft.Visible = False
                    btnBack.Visible = True

                    ' The Add New button is optional in ActionPanel and is shown only if it
                    ' exists.
                    Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                    If Not IsNothing(btnAddNew) Then
                        btnAddNew.Visible = True
                    End If

                    ' The customer search link is hidden through its inline display style.
                    lnkSearchCustomer.Style.Item("display") = "none"
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False


                    ' The item list is reloaded and its editing is switched off.
                    PopulateItems(Nothing)
                    EnableDisableGvList(False)
                    ' The success message appears only after the commit and all the reloads have
                    ' finished without error.
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                Catch ex As Exception
                    ' Any exception in the save undoes every write in this pass, including stock
                    ' and quotation changes. The popup shows the SQL text last in use, with single
                    ' quotes removed. After the commit the connection is closed and the posted
                    ' number stays.
                    If sqlConnection1.State = ConnectionState.Open Then
                        ' A rollback is attempted only while the connection is still open.
                        ' Restoring transNo lets the caller's field keep the number it had.
                        trans.Rollback()
                        transNo = prevTransNo
                    End If
                    da.Dispose()
                    cmd.Dispose()
                    sqlConnection1.Close()
                    ' The popup shows the text of the SQL statement that was last assigned, with
                    ' single quotes removed.
                    ShowPopupMessage("Error:" & Replace(sql, "'", ""), "Not Saved!")
                End Try
            End If

        End While
        Finally
            ' Closing a connection with an open transaction rolls it back and releases its locks.
            sqlConnection1.Close()
        End Try

    End Sub

End Class
