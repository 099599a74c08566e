' Posts a purchase request from the page's controls to MySQL inside a single transaction. PostThis
' first validates the form, then checks whether purchaseRequesth already holds a header with the
' entered transaction number. If it does and fileattachment has a row for it, the header and line
' rows get a freshly generated number, Open status and the custom field values. Otherwise a new
' header is inserted, the user's unassigned draft lines are claimed and marked POSTED, and open
' quantities on the procurement lines they came from are reduced. A successful commit locks and
' refreshes the form, while a failure rolls back and shows a popup.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json

Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns without touching the database when ValidateFields fails. Results reach the user only
    ''' through ShowPopupMessage and the state of the page's controls, not through a return value.
    ''' </summary>
    Sub PostThis()

        Dim obj As New BasePage
        Dim sql As String
        Dim dt As DataTable
        Dim blnLoop As Boolean

        If ValidateFields() = False Then
            Exit Sub
        End If


        sql = ""
        dt = New DataTable
        blnLoop = True


        ' Every branch inside either sets blnLoop to False or leaves the Sub, so the loop body
        ' runs exactly once.
        Do While blnLoop = True

            ' Whether a header already exists for the typed number decides between renumbering an
            ' existing request and inserting a new one.
            sql = "Select * From purchaseRequesth where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
            dt = obj.GetSQLQuery(sql, Session("dbName"))

            If dt.Rows.Count > 0 Then

                'GET CORRECT NEW TRANSNO HERE
                sql = "Select id From fileattachment Where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' And parentModule = 'PurchaseRequestForm' "
                ' An existing request needs at least one fileattachment row tied to this form
                ' before it can be renumbered. With none, the user only gets a note and nothing is
                ' written.
                dt = obj.GetSQLQuery(sql, Session("dbName"))
                If dt.Rows.Count > 0 Then
                    Dim dbConn As MySqlConnection = New MySqlConnection
                    Dim dbCmd As MySqlCommand = New MySqlCommand
                    Dim dbTrans As MySqlTransaction
                    Dim dba As MySqlDataAdapter = New MySqlDataAdapter
                    Dim ds As DataSet = New DataSet

                    Dim newTransNo As String

                    ' This runs before the connection and transaction below exist, so nothing it
                    ' does happens under dbTrans.
                    newTransNo = GenerateNewTransNo()

                    dbConn = obj.GetConnection(Session("dbName"))
                    dbConn.Open()
                    ' This ReadCommitted transaction covers both renumbering updates. Every exit
                    ' path below either commits or rolls back, and then closes the connection.
                    dbTrans = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With dbCmd
                        .Connection = dbConn
                        .Transaction = dbTrans
                    End With

                    Try
                        Dim strQuery As String = ""

                        Dim dtUDFList As New DataTable
                        ' Returns one row per custom field of g_TableName. Each row's dataType,
                        ' validationType and aliasID choose which control is read and how its
                        ' value reaches the SQL.
                        dtUDFList = CustomFields(g_TableName)

                        'LOOP THROUGH COLLECTION
                        For Each dr2 In dtUDFList.Rows
                            'SET VALUES FOR CONTROL AND FIELD VALUE FOR SAVING/DISPLAY

                            If dr2("dataType") = "A" Then
                                ' Text fields (dataType A) are bound as named parameters
                                ' @U_<aliasID>. These stay on dbCmd, so both UPDATE statements
                                ' below can use them. For example, aliasID 3 with text ' abc '
                                ' adds @U_3 = 'abc' and appends 'U_3 = @U_3,'.
                                Select Case dr2("validationType")
                                    Case "N"    'Note
                                        ' The control is located in pnlUDF by naming convention.
                                        ' If it is absent, TryCast gives Nothing and reading Text
                                        ' throws, which the Catch turns into a rollback and an
                                        ' error popup.
                                        Dim txtU_ As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr2("aliasID")), TextBox)
                                        dbCmd.Parameters.AddWithValue("@U_" & dr2("aliasID"), Trim(txtU_.Text))
                                        ' Every fragment ends in a comma, so the fixed transNo
                                        ' assignment can follow the last one directly in the SET
                                        ' clause.
                                        If Trim(strQuery) = "" Then
                                            strQuery = "U_" & dr2("aliasID") & " = @U_" & dr2("aliasID") & ","
                                        Else
                                            strQuery = strQuery & "U_" & dr2("aliasID") & " = @U_" & dr2("aliasID") & ","
                                        End If

                                    Case "V"    'List of Values
                                        Dim cboU_ As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr2("aliasID")), DropDownList)
                                        dbCmd.Parameters.AddWithValue("@U_" & dr2("aliasID"), Trim(cboU_.SelectedValue))
                                        If Trim(strQuery) = "" Then
                                            strQuery = "U_" & dr2("aliasID") & " = @U_" & dr2("aliasID") & ","
                                        Else
                                            strQuery = strQuery & "U_" & dr2("aliasID") & " = @U_" & dr2("aliasID") & ","
                                        End If

                                End Select

                            ElseIf dr2("dataType") = "N" Then

                                'Get if it is a number or currency, etc.
                                Select Case dr2("validationType")

                                    ' Numeric fields are inlined as quoted literals produced by
                                    ' CDbl rather than parameterised. For example, aliasID 7 with
                                    ' '12.5' appends "U_7 = '12.5',".
                                    Case "N"    'Number

                                        Dim txtU_ As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr2("aliasID")), TextBox)
                                        If IsNumeric(txtU_.Text) Then
                                            If Trim(strQuery) = "" Then
                                                strQuery = "U_" & dr2("aliasID") & " = '" & CDbl(txtU_.Text) & "',"
                                            Else
                                                strQuery = strQuery & "U_" & dr2("aliasID") & " = '" & CDbl(txtU_.Text) & "',"
                                            End If
                                        Else
                                            ' Non-numeric input aborts the whole post. This path
                                            ' leaves the Sub directly and never reaches the Catch,
                                            ' so it must roll back and close the connection
                                            ' itself.
                                            dbTrans.Rollback()
                                            dba.Dispose()
                                            dbCmd.Dispose()
                                            dbConn.Close()
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr2("descr"), "'", ""), "Invalid entry")
                                            Exit Sub
                                        End If

                                    ' A numeric list field follows the same rule: its selected
                                    ' value must be numeric, or the post is rolled back and
                                    ' abandoned.
                                    Case "V"    'List of Values

                                        Dim cboU_ As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr2("aliasID")), DropDownList)
                                        If IsNumeric(cboU_.SelectedValue) Then
                                            If Trim(strQuery) = "" Then
                                                strQuery = "U_" & dr2("aliasID") & " = '" & CDbl(cboU_.SelectedValue) & "', "
                                            Else
                                                strQuery = strQuery & "U_" & dr2("aliasID") & " = '" & CDbl(cboU_.SelectedValue) & "', "
                                            End If
                                        Else
                                            dbTrans.Rollback()
                                            dba.Dispose()
                                            dbCmd.Dispose()
                                            dbConn.Close()
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr2("descr"), "'", ""), "Invalid entry")
                                            Exit Sub
                                        End If

                                End Select

                            End If

                        Next

                        ' UPDATE PARENT HEADER & LINES
                        sql = "Update purchaseRequesth SET " & strQuery & "transNo = '" & newTransNo & "', " &
                              " status = 'Open' where transNo = '" & MySqlHelper.EscapeString(txtTransNo.Text) & "' "
                        ' strQuery already ends in a comma. With one note field the statement
                        ' reads "SET U_3 = @U_3,transNo = '<new>', status = 'Open' where transNo =
                        ' '<old>'". The old number still comes from the textbox, which is
                        ' overwritten only after commit.
                        dbCmd.CommandText = sql
                        dbCmd.CommandType = CommandType.Text
                        dbCmd.ExecuteNonQuery()

                        'UPDATE MAIN ITEM TABLE
                        sql = "Update purchaseRequestl SET " & strQuery & "transNo = '" & newTransNo & "' where transNo = '" & MySqlHelper.EscapeString(txtTransNo.Text) & "'"
                        ' The same custom field assignments are applied to the line table, and the
                        ' lines move to the new number. Both updates rely on txtTransNo still
                        ' holding the old number when they run.
                        dbCmd.CommandText = sql
                        dbCmd.CommandType = CommandType.Text
                        dbCmd.ExecuteNonQuery()

                        ' Both updates become visible together. The UI changes below run only
                        ' after a successful commit.
                        dbTrans.Commit()

                        dba.Dispose()
                        dbCmd.Dispose()
                        dbConn.Close()

                        ' Session and the textbox take the new number before the form is
                        ' reinitialised and refreshed.
                        Session("transNo") = newTransNo
                        txtTransNo.Text = newTransNo

                        ' This puts the form into its posted, read-only state: editing controls
                        ' are disabled, and print, close and add-new are the buttons offered.
                        EnableFields(False)

                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False

                        lblStatus.Text = "Posted"

                        InitializeSession()

                        ViewData()

                        btnPost.Visible = False
                        btnCancel.Visible = False
                        btnPrint.Visible = True
                        btnClose.Visible = True
                        btnAddNew.Visible = True
                        lnkSearchUser.Style("display") = "none"

                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                        PopulateItems(Nothing)
                        EnableDisableGvList(False)

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")

                    Catch ex As Exception
                        dbTrans.Rollback()
                        dba.Dispose()
                        dbCmd.Dispose()
                        dbConn.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try


                    blnLoop = False
                Else
                    ShowPopupMessage("You Dont have any File Attachment", "NOTE!")
                    blnLoop = False
                End If

            Else
                ' No header exists yet, so this is a first post. The loop ends after this pass,
                ' and a new header is inserted using the typed number.
                blnLoop = False

                Dim dbConn As MySqlConnection = New MySqlConnection
                Dim dbCmd As MySqlCommand = New MySqlCommand
                Dim dbTrans As MySqlTransaction
                Dim dba As MySqlDataAdapter = New MySqlDataAdapter
                Dim ds As DataSet = New DataSet

                dbConn = obj.GetConnection(Session("dbName"))
                dbConn.Open()
                ' This one transaction covers the header insert, the claiming of draft lines and
                ' the procurement quantity reductions, so they commit or roll back together.
                dbTrans = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)

                With dbCmd
                    .Connection = dbConn
                    .Transaction = dbTrans
                End With

                Try
                    Dim strHUDF As String = ""
                    Dim strLUDF As String = ""

                    Dim dtUDFList As New DataTable
                    dtUDFList = CustomFields(g_TableName)

                    'LOOP THROUGH COLLECTION
                    For Each dr2 In dtUDFList.Rows
                        ' strHUDF gains a column for every custom field row, while strLUDF gains a
                        ' value only in the A and N branches below. The two lists must end with
                        ' the same count and order for the INSERT columns and values to line up.
                        If Trim(strHUDF) = "" Then
                            strHUDF = "U_" & dr2("aliasID") & ","
                        Else
                            strHUDF = strHUDF & "U_" & dr2("aliasID") & ","
                        End If
                        'SET VALUES FOR CONTROL AND FIELD VALUE FOR SAVING/DISPLAY

                        If dr2("dataType") = "A" Then
                            Select Case dr2("validationType")
                                Case "N"    'Note
                                    Dim txtU_ As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr2("aliasID")), TextBox)
                                    ' Text fields are bound as @U_<aliasID>, and only the
                                    ' placeholder goes into the values list, for example "@U_3,".
                                    dbCmd.Parameters.AddWithValue("@U_" & dr2("aliasID"), Trim(txtU_.Text))
                                    If Trim(strLUDF) = "" Then
                                        strLUDF = "@U_" & dr2("aliasID") & ","
                                    Else
                                        strLUDF = strLUDF & "@U_" & dr2("aliasID") & ","
                                    End If

                                Case "V"    'List of Values
                                    Dim cboU_ As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr2("aliasID")), DropDownList)
                                    dbCmd.Parameters.AddWithValue("@U_" & dr2("aliasID"), Trim(cboU_.SelectedValue))
                                    If Trim(strLUDF) = "" Then
                                        strLUDF = "@U_" & dr2("aliasID") & ","
                                    Else
                                        strLUDF = strLUDF & "@U_" & dr2("aliasID") & ","
                                    End If

                            End Select

                        ElseIf dr2("dataType") = "N" Then

                            'Get if it is a number or currency, etc.
                            Select Case dr2("validationType")

                                Case "N"    'Number

                                    Dim txtU_ As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr2("aliasID")), TextBox)
                                    If IsNumeric(txtU_.Text) Then
                                        If Trim(strLUDF) = "" Then
                                            ' Numeric field values are inlined as quoted CDbl
                                            ' results, for example "'12.5',", in the same position
                                            ' as their column in strHUDF.
                                            strLUDF = "'" & CDbl(txtU_.Text) & "',"
                                        Else
                                            strLUDF = strLUDF & "'" & CDbl(txtU_.Text) & "',"
                                        End If
                                    Else
                                        ' This is the same early exit as in the renumbering path:
                                        ' roll back, release resources and leave without reaching
                                        ' the Catch.
                                        dbTrans.Rollback()
                                        dba.Dispose()
                                        dbCmd.Dispose()
                                        dbConn.Close()
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr2("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If

                                Case "V"    'List of Values

                                    Dim cboU_ As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr2("aliasID")), DropDownList)
                                    If IsNumeric(cboU_.SelectedValue) Then
                                        If Trim(strLUDF) = "" Then
                                            strLUDF = "'" & CDbl(cboU_.SelectedValue) & "', "
                                        Else
                                            strLUDF = strLUDF & "'" & CDbl(cboU_.SelectedValue) & "', "
                                        End If
                                    Else
                                        dbTrans.Rollback()
                                        dba.Dispose()
                                        dbCmd.Dispose()
                                        dbConn.Close()
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr2("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If

                            End Select

                        End If
                    Next


                    ' UPDATE PARENT HEADER & LINES
                    sql = "Insert Into purchaseRequesth ( " &
                            " transno, " &
                            " brcode, " &
                            " status, " &
                            " transDate, " &
                            " validuntildate, " &
                            " documentDate, " &
                            " usercode, " &
                            " doctype, " &
                            " refNo, " &
                            " remarks, " &
                            " totalBeforeDiscount, " &
                            " discount, " &
                            " freight, " &
                            " tax, " & strHUDF &
                            " totalPaymentDue, " &
                            " buyer, " &
                            " department, " &
                            " currencyCode, " &
                            " exchangerate, " &
                            " dtAdded, " &
                            " addedByuser " &
                            " ) " &
                            "Values ( " &
                            " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " &
                            " '" & Session("brcode") & "', " &
                            " 'Open', " &
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & Format(CDate(txtValidUntil.Text), "yyyy-MM-dd") & "', " &
                            " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                            " @userCode, " &
                            " '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " &
                            " @refNo, " &
                            " @remarks, " &
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                            " '" & CDbl(txtDiscount.Text) & "', " &
                            " '" & CDbl(txtFreight.Text) & "', " &
                            " '" & CDbl(txtTax.Text) & "', " & strLUDF &
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                            " @buyer, " &
                            " @department, " &
                            " @currencyCode, " &
                            " '" & CDbl(txtExchangeRate.Text) & "', " &
                            " now(), " &
                            " '" & Session("usercd") & "' " &
                            " ) "
                    ' These parameters only need to exist on dbCmd before ExecuteNonQuery, so
                    ' binding them after the SQL text is built is enough. The dates pass through
                    ' CDate while the text is built, so an unparsable date throws inside the Try
                    ' and rolls everything back.
                    dbCmd.Parameters.AddWithValue("@userCode", Trim(txtUserCode.Text))
                    dbCmd.Parameters.AddWithValue("@refNo", Trim(txtRefNo.Text))
                    dbCmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    dbCmd.Parameters.AddWithValue("@buyer", Trim(txtBuyer.Text))
                    dbCmd.Parameters.AddWithValue("@department", cboDepartment.SelectedValue)
                    dbCmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    dbCmd.CommandText = sql
                    dbCmd.CommandType = CommandType.Text
                    ' Inserts the header with status Open. strHUDF and strLUDF each end in a
                    ' comma, so they slot in just before totalPaymentDue in the column and value
                    ' lists.
                    dbCmd.ExecuteNonQuery()

                    'UPDATE MAIN ITEM TABLE
                    sql = "Update purchaseRequestl set " &
                             "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " &
                             "   openQty=qty, " &
                             "   lnstatus='POSTED' " &
                             "where transno=''" &
                             "       and lnstatus=''" &
                             "       and brcode='" & Session("brcode") & "'" &
                             "       and usercd='" & Session("usercd") & "'"

                    ' Claims the draft lines: rows with an empty transno and lnstatus for this
                    ' branch and user get the request number, openQty reset to qty and lnstatus
                    ' POSTED. Lines of other users or branches are not touched.
                    dbCmd.CommandText = sql
                    dbCmd.CommandType = CommandType.Text
                    dbCmd.ExecuteNonQuery()
                    dbCmd.CommandTimeout = 360

                    'UPDATE BASED DOCUMENTS
                    Dim dtLines As New DataTable
                    ' Reads the just-claimed lines back through dbCmd, which is still bound to
                    ' dbTrans, so this SELECT sees the uncommitted update above.
                    sql = " Select basedfrom, " &
                            "        basedTransno, " &
                            "        lineID, " &
                            "        qty " &
                            " From purchaseRequestl t " &
                            " where transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
                    dbCmd.CommandText = sql
                    dbCmd.CommandTimeout = 360
                    dba = New MySqlDataAdapter(dbCmd)
                    dba.Fill(ds)
                    dtLines = ds.Tables(0)
                    ' Only lines whose basedFrom is 'APPP' affect another table. For those,
                    ' basedTransNo holds the lineID of the source procurement line.
                    For Each dr In dtLines.Rows
                        If dr.Item("basedFrom") = "APPP" Then
                            ' UPDATE COLLECTION LINES
                            sql = "Update aprocurementl set " &
                                  "   openQty = (openQty - " & CDbl(dr.Item("qty")) & ") " &
                                  "Where lineID = '" & dr.Item("basedTransNo") & "' "
                            dbCmd.CommandText = sql
                            dbCmd.CommandType = CommandType.Text
                            dbCmd.ExecuteNonQuery()
                        End If
                    Next

                    ' Header, claimed lines and procurement quantities become visible together. A
                    ' failure before this point leaves none of them changed.
                    dbTrans.Commit()

                    dba.Dispose()
                    dbCmd.Dispose()
                    dbConn.Close()

                    ' Unlike the renumbering path, the typed number stays as the request number.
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
                    btnClose.Visible = True
                    btnAddNew.Visible = True
                    lnkSearchUser.Style("display") = "none"

                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                    PopulateItems(Nothing)
                    EnableDisableGvList(False)

                    ShowPopupMessage("Record Successfully Saved!", "Saved!")


                Catch ex As Exception
                    ' Rolls back the insert, the line claim and any quantity reductions made so
                    ' far, then releases the connection and reports the error without quotes.
                    dbTrans.Rollback()
                    dba.Dispose()
                    dbCmd.Dispose()
                    dbConn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try

            End If
        Loop

    End Sub


End Class
