' Posts a sales quotation header into salesquotationh and stamps its lines in salesquotationl, all
' in one serializable MySQL transaction. A New or Draft document first gets a branch-scoped number
' from the highest numeric suffix already stored. A loop then checks that number against the
' header table and draws again until it finds one that is not taken. With a free number, the code
' either updates an existing header (Open, or a Draft that already shows a number) or inserts a
' new one. User-defined columns built from CustomFields and the controls in pnlUDF are spliced
' into that SQL. After the commit the page is locked, reloaded and its buttons reset; any
' exception rolls back and shows a popup.
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' transNo is ByRef, so the caller sees the number given to the document, or the query-string
    ''' id when the save is rolled back. For an Open document the caller's value is only used for
    ''' the existence check in the loop; the header update itself is keyed and written from
    ''' txtTransNo.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)

        ' BasePage is used here only for GetConnection.
        Dim bp As New BasePage
        Dim strSQL As String = ""

        ' dt holds the first table of whichever query ran last; each query fills a fresh DataSet
        ' and reassigns it.
        Dim dt As New DataTable
        ' Loop control: it stays True while the candidate number collides with an existing header,
        ' and becomes False once a free number is found, so the save is attempted exactly once.
        Dim sqlOk As Boolean = True

        Dim conn As New MySqlConnection
        Dim comm As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim sqlDA As New MySqlDataAdapter
        Dim dsTemp As New DataSet

        ' Highest numeric suffix found for the branch; the ifnull in the query makes it 0 when the
        ' branch has no headers yet.
        Dim maxNo As Long = 0

        ' The database is chosen per session from dbName. The connection is opened here and closed
        ' in the success or failure branch of the save, and in the Finally below in any case.
        conn = bp.GetConnection(Session("dbName"))

        ' The connection must be open before BeginTransaction, and every later command joins this
        ' one transaction.
        conn.Open()
        ' Under Serializable, InnoDB reads the plain SELECTs below with shared locks, so the rows
        ' read while choosing a number stay locked until commit or rollback.
        trans = conn.BeginTransaction(IsolationLevel.Serializable)
        ' The outer Try has only a Finally, so the connection is closed whether the loop ends by
        ' saving, by a caught error, or by an exception thrown outside the inner Try.
        Try

        ' The one command object is reused for every statement below; each reuse replaces its text
        ' and clears or rebuilds its parameters first.
        With comm
            .Connection = conn
            .Transaction = trans
        End With

        ' Only Draft and New documents get a freshly generated number; any other status keeps the
        ' transNo the caller passed in.
        If Trim(lblStatus.Text) = "Draft" Or Trim(lblStatus.Text) = "New" Then

            'assign no here
            dsTemp = New DataSet

            ' right(transNo,6) takes the last six characters, cast to an unsigned number, and max
            ' picks the highest for the branch. For example, with stored numbers ending 000039 and
            ' 000041 the result is 41.
            strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM salesquotationh where brcode=@brcode"

            comm.CommandText = strSQL
            comm.CommandTimeout = 360
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@brcode", Session("brcode"))

            sqlDA = New MySqlDataAdapter(comm)
            sqlDA.Fill(dsTemp)
            dt = dsTemp.Tables(0)

            ' The aggregate returns a single row, so only the first row is read and the loop exits
            ' at once.
            For Each dr As DataRow In dt.Rows
                maxNo = dr("MaxTrans")
                Exit For
            Next

            ' Builds "SQ-", the branch code, a dash and the next value padded to six digits. With
            ' maxNo 41 and brcode B1 this gives SQ-B1-000042.
            transNo = "SQ-" & Session("brcode") & "-" & (maxNo + 1).ToString.PadLeft(6, "0")
        End If

        ' Each pass checks whether the candidate number already exists in the header table. A hit
        ' draws a new number and loops again; a miss runs the save once and ends the loop.
        Do While sqlOk = True

            dsTemp = New DataSet

            ' The check matches transNo across all branches, while the number itself is derived
            ' per branch.
            strSQL = "Select * From salesquotationh where transNo = @transNo"
            comm.CommandText = strSQL
            comm.CommandTimeout = 360
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@transNo", Trim(transNo))

            sqlDA = New MySqlDataAdapter(comm)
            sqlDA.Fill(dsTemp)
            dt = dsTemp.Tables(0)

            ' A matching row means the candidate is taken, so a new number is derived from the
            ' branch's current maximum and tested on the next pass.
            If dt.Rows.Count > 0 Then

                ' Keeps the loop running so the newly drawn number is checked before any write.
                sqlOk = True

                'assign no here
                dsTemp = New DataSet

                ' Same query as the one before the loop, run again inside the transaction to draw
                ' a replacement number.
                strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM salesquotationh where brcode=@brcode"

                comm.CommandText = strSQL
                comm.CommandTimeout = 360
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@brcode", Session("brcode"))

                sqlDA = New MySqlDataAdapter(comm)
                sqlDA.Fill(dsTemp)
                dt = dsTemp.Tables(0)

                For Each dr As DataRow In dt.Rows
                    maxNo = dr("MaxTrans")
                    Exit For
                Next

                transNo = "SQ-" & Session("brcode") & "-" & (maxNo + 1).ToString.PadLeft(6, "0")
            Else
                ' Setting this before the save means the loop ends after this pass whether the
                ' save succeeds or throws.
                sqlOk = False

                ' The inner Try catches any failure during the save, rolls it back and reports it,
                ' without leaving the loop to run again.
                Try

                    ' And binds tighter than Or, so this reads as (Draft with a number shown) Or
                    ' the Open test. A New document, or a Draft with an empty number, falls
                    ' through to the insert path below.
                    If Trim(lblStatus.Text) = "Draft" And Trim(txtTransNo.Text) <> "" Or Trim(lblStatus.Text = "Open") Then

                        Dim strCF As String = ""
                        Dim dtCF As New DataTable
                        ' CustomFields is read here for the columns dataType, validationType,
                        ' aliasID and descr, one row per user-defined field.
                        dtCF = CustomFields(g_TableName)

                        ' Clearing drops the parameters of the earlier SELECT. The custom-field
                        ' parameters are added next, and the fixed header parameters are appended
                        ' later to the same collection.
                        comm.Parameters.Clear()

                        ' Builds SET fragments for the user-defined fields, each ending in a comma
                        ' so the whole string can sit between freight and tax. For example, alias
                        ' IDs 3 and 7 give "U_3 = @U_3,U_7 = @U_7,".
                        For Each drCF As DataRow In dtCF.Rows
                            ' For dataType "A" the value is passed as trimmed text with no numeric
                            ' check; any other validationType adds nothing for that field.
                            If drCF("dataType") = "A" Then
                                Select Case drCF("validationType")
                                    Case "N"
                                        ' Controls are found by naming convention: txtU_ plus
                                        ' aliasID for text boxes, cboU_ plus aliasID for
                                        ' drop-downs. If FindControl finds nothing, reading .Text
                                        ' throws, and the Catch rolls the post back.
                                        Dim pnlTBNumeric As TextBox = (CType(pnlUDF.FindControl("txtU_" & drCF("aliasID")), System.Web.UI.WebControls.TextBox))

                                        If Trim(strCF) = "" Then
                                            strCF = "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ","
                                        Else
                                            strCF = strCF & "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ","
                                        End If
                                        comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), Trim(pnlTBNumeric.Text))

                                    Case "V"
                                        Dim pnlCBOValid As DropDownList = (CType(pnlUDF.FindControl("cboU_" & drCF("aliasID")), System.Web.UI.WebControls.DropDownList))

                                        If Trim(strCF) = "" Then
                                            strCF = "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ","
                                        Else
                                            strCF = strCF & "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ","
                                        End If
                                        comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), Trim(pnlCBOValid.SelectedValue))
                                End Select
                            Else
                                ' Numeric fields are converted with CDbl only when IsNumeric
                                ' passes. Otherwise the post stops with a message naming the field.
                                If drCF("dataType") = "N" Then
                                    Select Case drCF("validationType")
                                        Case "N"
                                            Dim pnlTBNumeric As TextBox = (CType(pnlUDF.FindControl("txtU_" & drCF("aliasID")), System.Web.UI.WebControls.TextBox))

                                            ' IsNumeric fails on empty text, so a blank numeric
                                            ' field stops the post rather than storing null or
                                            ' zero.
                                            If IsNumeric(pnlTBNumeric.Text) = True Then
                                                If Trim(strCF) = "" Then
                                                    strCF = "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ","
                                                Else
                                                    strCF = strCF & "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ","
                                                End If
                                                comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), CDbl(pnlTBNumeric.Text))
                                            Else
                                                ' Apostrophes are removed from the field description
                                                ' before it goes into the message; the Catch strips
                                                ' them from the whole message as well.
                                                Throw New Exception("Please enter a valid numeric value for " & Replace(drCF("descr"), "'", ""))
                                            End If

                                        Case "V"
                                            Dim pnlCBOValid As DropDownList = (CType(pnlUDF.FindControl("cboU_" & drCF("aliasID")), System.Web.UI.WebControls.DropDownList))

                                            If IsNumeric(pnlCBOValid.SelectedValue) = True Then
                                                If Trim(strCF) = "" Then
                                                    ' This fragment ends in ", " rather than ","; the
                                                    ' SQL reads the same either way.
                                                    strCF = "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ", "
                                                Else
                                                    strCF = strCF & "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ", "
                                                End If
                                                comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), CDbl(pnlCBOValid.SelectedValue))
                                            Else
                                                Throw New Exception("Please enter a valid numeric value for " & Replace(drCF("descr"), "'", ""))
                                            End If
                                    End Select
                                Else
                                    ' dataType "D" is the only other type handled; fields of any
                                    ' other type add no fragment and no parameter.
                                    If drCF("dataType") = "D" Then
                                        Dim pnlTBDate As TextBox = (CType(pnlUDF.FindControl("txtU_" & drCF("aliasID")), System.Web.UI.WebControls.TextBox))

                                        ' An empty date writes a literal null with no parameter;
                                        ' otherwise the trimmed text is passed as-is for MySQL to
                                        ' interpret.
                                        If pnlTBDate.Text.Trim = "" Then
                                            strCF += "U_" & drCF("aliasID") & " = null,"
                                        Else
                                            strCF += "U_" & drCF("aliasID") & " = @U_" & drCF("aliasID") & ","
                                            comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), Trim(pnlTBDate.Text))
                                        End If

                                    End If

                                End If
                            End If
                        Next

                        ' An Open header is updated where transNo equals the number in the text
                        ' box, and transNo is set to that same value, so its number does not
                        ' change.
                        If lblStatus.Text = "Open" Then
                            strSQL = "Update salesquotationh " & _
                                        "Set    " & _
                                        "   transNo = @transNo, " & _
                                        "   brcode = @brcode, " & _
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
                                        "   freight = @freight, " & strCF & _
                                        "   tax = @tax, " & _
                                        "   totalPaymentDue = @totalPaymentDue, " & _
                                        "   salesPerson = @salesPerson, " & _
                                        "   paymentTerms = @paymentTerms, " & _
                                        "   currencyCode = @currencyCode, " & _
                                        "   exchangerate = @exchangerate, " & _
                                        "   dtLastModified  = now(), " & _
                                        "   lastModifiedByUser = @usercd, " & _
                                        "   shipToAddress = @shipToAddress, " & _
                                        "   billToAddress = @billToAddress, " & _
                                        "   childBP = @childBP " & _
                                        " where transNo = @oldTransNo "

                            ' MySqlCommand binds parameters by name, so it does not matter that
                            ' the custom-field parameters were added before these.
                            comm.CommandText = strSQL
                            comm.CommandType = CommandType.Text
                            comm.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            comm.Parameters.AddWithValue("@brcode", Session("brcode"))
                            ' CDate parses the text box in the current culture and Format rewrites
                            ' it as yyyy-MM-dd; text that is not a date throws and rolls back the
                            ' post.
                            comm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            comm.Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            comm.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            comm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            ' CDbl throws on empty or non-numeric text, so every amount box must
                            ' hold a number for the post to go through.
                            comm.Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                            comm.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                            comm.Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                            comm.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                            comm.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            comm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            comm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            comm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            comm.Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                            comm.Parameters.AddWithValue("@usercd", Session("usercd"))
                            comm.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                            comm.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                            comm.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                            ' For an Open document both @transNo and @oldTransNo come from the
                            ' text box.
                            comm.Parameters.AddWithValue("@oldTransNo", Trim(txtTransNo.Text))
                            comm.ExecuteNonQuery()
                        Else

                            ' A Draft header is found by its draftNo, which equals the number
                            ' shown in the text box. Its transNo is replaced with the number drawn
                            ' above, and its status becomes Open.
                            strSQL = "Update salesquotationh " & _
                            "Set    " & _
                            "   transNo = @transNo, " & _
                            "   brcode = @brcode, " & _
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
                            "   freight = @freight, " & strCF & _
                            "   tax = @tax, " & _
                            "   totalPaymentDue = @totalPaymentDue, " & _
                            "   salesPerson = @salesPerson, " & _
                            "   paymentTerms = @paymentTerms, " & _
                            "   currencyCode = @currencyCode, " & _
                            "   exchangerate = @exchangerate, " & _
                            "   dtLastModified  = now(), " & _
                            "   lastModifiedByUser = @usercd, " & _
                            "   shipToAddress = @shipToAddress, " & _
                            "   billToAddress = @billToAddress, " & _
                            "   childBP = @childBP " & _
                            " where draftNo = @oldTransNo "

                            comm.CommandText = strSQL
                            comm.CommandType = CommandType.Text
                            ' Uses the number drawn in the loop rather than the text box, which
                            ' still holds the draft number.
                            comm.Parameters.AddWithValue("@transNo", transNo)
                            comm.Parameters.AddWithValue("@brcode", Session("brcode"))
                            comm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            comm.Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            comm.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            comm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            comm.Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                            comm.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                            comm.Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                            comm.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                            comm.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            comm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            comm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            comm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            comm.Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                            comm.Parameters.AddWithValue("@usercd", Session("usercd"))
                            comm.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                            comm.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                            comm.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                            comm.Parameters.AddWithValue("@oldTransNo", Trim(txtTransNo.Text))
                            comm.ExecuteNonQuery()
                        End If

                        ' An Open document's lines are left as they are; only Draft lines are
                        ' renumbered and posted.
                        If lblStatus.Text = "Open" Then

                        Else
                            ' Moves the draft's lines, those keyed by the draft number for this
                            ' branch and user, onto the new number. Each line gets openqty reset
                            ' to qty and lnstatus set to POSTED.
                            strSQL = "Update salesquotationl set " & _
                                       "   transNo = @transNo, " & _
                                       "   openqty=qty, " & _
                                       "   lnstatus='POSTED' where transno=@oldTransNo " & _
                                       "       and brcode=@brcode" & _
                                       "       and usercd=@usercd"

                            comm.CommandText = strSQL
                            comm.CommandType = CommandType.Text
                            ' The header parameters are still in the collection; without this
                            ' Clear, @transNo would be added a second time.
                            comm.Parameters.Clear()
                            comm.Parameters.AddWithValue("@transNo", transNo)
                            comm.Parameters.AddWithValue("@oldTransNo", Trim(txtTransNo.Text))
                            comm.Parameters.AddWithValue("@brcode", Session("brcode"))
                            comm.Parameters.AddWithValue("@usercd", Session("usercd"))
                            comm.ExecuteNonQuery()
                        End If

                    Else
                        ' Insert path: a New document, or a Draft with no number yet. strFields
                        ' and strValues must end up with the same number of entries, in the same
                        ' order.
                        Dim strFields As String = ""
                        Dim strValues As String = ""

                        Dim dtCF As New DataTable
                        ' The same field list drives both the column names and the values, so each
                        ' field's column and value are appended in the same pass.
                        dtCF = CustomFields(g_TableName)

                        comm.Parameters.Clear()

                        ' Only the types handled below (D, or A or N validated N or V) get a
                        ' column in strFields. A value for each one must therefore also reach
                        ' strValues.
                        For Each drCF As DataRow In dtCF.Rows
                            ' This test admits exactly the cases the branches below give a value
                            ' for, so strFields and strValues stay in step.
                            If drCF("dataType") = "D" OrElse ((drCF("dataType") = "A" OrElse drCF("dataType") = "N") AndAlso (drCF("validationType") = "N" OrElse drCF("validationType") = "V")) Then
                                If Trim(strFields) = "" Then
                                    strFields = "U_" & drCF("aliasID") & ","
                                Else
                                    strFields = strFields & "U_" & drCF("aliasID") & ","
                                End If
                            End If

                            ' For dataType "A" the value is passed as trimmed text, like the
                            ' matching branch in the update path.
                            If drCF("dataType") = "A" Then
                                Select Case drCF("validationType")
                                    Case "N"
                                        Dim pnlTBNumeric As TextBox = (CType(pnlUDF.FindControl("txtU_" & drCF("aliasID")), System.Web.UI.WebControls.TextBox))

                                        If Trim(strValues) = "" Then
                                            strValues = "@U_" & drCF("aliasID") & ","
                                        Else
                                            strValues = strValues & "@U_" & drCF("aliasID") & ","
                                        End If
                                        comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), Trim(pnlTBNumeric.Text))

                                    Case "V"
                                        Dim pnlCBOValid As DropDownList = (CType(pnlUDF.FindControl("cboU_" & drCF("aliasID")), System.Web.UI.WebControls.DropDownList))
                                        ' Each value placeholder is appended in the same iteration
                                        ' as its column name, keeping the positions aligned.
                                        If Trim(strValues) = "" Then
                                            strValues = "@U_" & drCF("aliasID") & ","
                                        Else
                                            strValues = strValues & "@U_" & drCF("aliasID") & ","
                                        End If
                                        comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), Trim(pnlCBOValid.SelectedValue))
                                End Select
                            Else
                                If drCF("dataType") = "N" Then
                                    Select Case drCF("validationType")
                                        Case "N"
                                            Dim pnlTBNumeric As TextBox = (CType(pnlUDF.FindControl("txtU_" & drCF("aliasID")), System.Web.UI.WebControls.TextBox))

                                            ' A blank or non-numeric entry throws here, before any
                                            ' header row is written.
                                            If IsNumeric(pnlTBNumeric.Text) = True Then
                                                If Trim(strValues) = "" Then
                                                    strValues = "@U_" & drCF("aliasID") & ","
                                                Else
                                                    strValues = strValues & "@U_" & drCF("aliasID") & ","
                                                End If
                                                comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), CDbl(pnlTBNumeric.Text))
                                            Else
                                                Throw New Exception("Please enter a valid numeric value for " & Replace(drCF("descr"), "'", ""))
                                            End If
                                        Case "V"
                                            Dim pnlCBOValid As DropDownList = (CType(pnlUDF.FindControl("cboU_" & drCF("aliasID")), System.Web.UI.WebControls.DropDownList))

                                            If IsNumeric(pnlCBOValid.SelectedValue) = True Then
                                                If Trim(strValues) = "" Then
                                                    ' The trailing ", " matches the comma convention of
                                                    ' the other fragments, so the fixed @totalPaymentDue
                                                    ' entry follows cleanly.
                                                    strValues = "@U_" & drCF("aliasID") & ", "
                                                Else
                                                    strValues = strValues & "@U_" & drCF("aliasID") & ", "
                                                End If
                                                comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), CDbl(pnlCBOValid.SelectedValue))
                                            Else
                                                Throw New Exception("Please enter a valid numeric value for " & Replace(drCF("descr"), "'", ""))
                                            End If
                                    End Select
                                Else
                                    If drCF("dataType") = "D" Then
                                        Dim pnlTBDate As TextBox = (CType(pnlUDF.FindControl("txtU_" & drCF("aliasID")), System.Web.UI.WebControls.TextBox))

                                        If pnlTBDate.Text.Trim = "" Then
                                            ' The literal null still fills the date column's slot
                                            ' in VALUES, keeping the count equal to strFields.
                                            strValues += " null,"
                                        Else
                                            strValues += "@U_" & drCF("aliasID") & ","
                                            comm.Parameters.AddWithValue("@U_" & drCF("aliasID"), Trim(pnlTBDate.Text))
                                        End If

                                    End If
                                End If
                            End If
                        Next

                        ' The condition above always sends Open documents to the update path, so
                        ' on this path the insert always runs.
                        If lblStatus.Text = "Open" Then

                        Else
                            ' strFields follows tax and strValues follows @tax. Each ends in a
                            ' comma, so the next fixed column and value follow without a gap, and
                            ' an empty string leaves the fixed lists unchanged.
                            strSQL = "Insert Into salesquotationh ( " & _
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
                                        " tax, " & strFields & _
                                        " totalPaymentDue, " & _
                                        " salesPerson, " & _
                                        " paymentTerms, " & _
                                        " currencyCode, " & _
                                        " exchangerate, " & _
                                        " dtAdded, " & _
                                        " addedByuser, " & _
                                        " shipToAddress, " & _
                                        " billToAddress, " & _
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
                                        " @tax, " & strValues & _
                                        " @totalPaymentDue, " & _
                                        " @salesPerson, " & _
                                        " @paymentTerms, " & _
                                        " @currencyCode, " & _
                                        " @exchangerate, " & _
                                        " now(), " & _
                                        " @usercd, " & _
                                        " @shipToAddress, " & _
                                        " @billToAddress, " & _
                                        " @childBP " & _
                                        " ) "


                            comm.CommandText = strSQL
                            comm.CommandType = CommandType.Text
                            ' dtAdded is set to now() and addedByuser comes from the session user.
                            comm.Parameters.AddWithValue("@transNo", Trim(transNo))
                            comm.Parameters.AddWithValue("@brcode", Session("brcode"))
                            comm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            comm.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            comm.Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            comm.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            comm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            comm.Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                            comm.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                            comm.Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                            comm.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                            comm.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            comm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            comm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            comm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            comm.Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                            comm.Parameters.AddWithValue("@usercd", Session("usercd"))
                            comm.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                            comm.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                            comm.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                            comm.ExecuteNonQuery()

                        End If


                        ' Lines entered before the header existed have an empty transno. Those
                        ' belonging to this branch and user are claimed by the new number and
                        ' posted.
                        strSQL = "Update salesquotationl set " & _
                                "   transno=@transNo, " & _
                                "   openQty=qty, " & _
                                "   lnstatus='POSTED' where transno='' " & _
                                "       and brcode=@brcode" & _
                                "       and usercd=@usercd"

                        comm.CommandText = strSQL
                        comm.CommandType = CommandType.Text
                        ' Clear again, so the header parameters do not collide with the three
                        ' below.
                        comm.Parameters.Clear()
                        comm.Parameters.AddWithValue("@transNo", Trim(transNo))
                        comm.Parameters.AddWithValue("@brcode", Session("brcode"))
                        comm.Parameters.AddWithValue("@usercd", Session("usercd"))
                        comm.ExecuteNonQuery()

                    End If

                    ' An Open document already shows its number; a posted draft or new document
                    ' shows the number just assigned.
                    If lblStatus.Text = "Open" Then 'no need update status of menu transaction

                    Else
                        txtTransNo.Text = transNo

                    End If

                    ' The commit makes the header and line changes visible together. From here on,
                    ' the code only refreshes the page.
                    trans.Commit()
                    sqlDA.Dispose()
                    comm.Dispose()
                    conn.Close()

                    ' lblStatus still holds the status from before posting; it is set to Open only
                    ' a few lines down.
                    If lblStatus.Text <> "Open" Then
                        txtTransNo.Text = transNo
                        btnEdit.Visible = True
                    End If

                    ' Locks the form fields, then the number and transaction date boxes
                    ' separately.
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False

                    txtTransNo.Text = txtTransNo.Text
                    ' The status is set to Open before the reload calls, so they run against the
                    ' posted state.
                    lblStatus.Text = "Open"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()

                    btnPost.Visible = False
                    btnCancel.Visible = False

                    ' This tests the label as it stands after ViewData and GetPrintLayout have
                    ' run.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If

                    btnClose.Visible = True
                    ' Hides the Edit button, overriding the Visible = True set a few lines above.
                    btnEdit.Visible = False
                    btnSaveAsDraft.Visible = False

                    ' TryCast gives Nothing when the control is missing or is not a Button; only a
                    ' found button is shown.
                    Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                    If Not (IsNothing(btnAdd)) Then
                        btnAdd.Visible = True
                    End If

                    lnkSearchCustomer.Style("display") = "none"

                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                    ' Reloads the items with no argument and locks the list grid, so lines cannot
                    ' be edited after posting.
                    PopulateItems(Nothing)
                    EnableDisableGvList(False)
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Catch ex As Exception
                    ' An exception before the commit rolls back and hands the caller its number
                    ' back; after it, the connection is already closed and the posted number
                    ' stays. sqlOk is already False, so the loop ends and nothing is retried.
                    If conn.State = ConnectionState.Open Then
                        ' Rolling back undoes the header write and the line updates together.
                        trans.Rollback()
                        ' Returns the caller the id the page was opened with, in place of the
                        ' number drawn for this attempt.
                        transNo = Request.QueryString("id")
                    End If
                    sqlDA.Dispose()
                    comm.Dispose()
                    conn.Close()
                    ' Apostrophes are removed from the error text before it is shown.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try

            End If

        Loop
        Finally
            ' Closing a connection with an open transaction rolls it back and releases its locks.
            conn.Close()
        End Try

        ' This runs after the loop whatever the outcome, so the text box ends up holding the id
        ' from the query string.
        txtTransNo.Text = Request.QueryString("id")

    End Sub

End Class
