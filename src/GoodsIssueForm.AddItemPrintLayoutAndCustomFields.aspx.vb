' Adds goods issue lines, fills the print menu and builds the custom field controls for the goods
' issue page. AddItem reads the item and the selected issue type's GL account. For each active
' dimension it takes a stored query text from qfields and inserts one gissuel row in which those
' texts run as subqueries. GetPrintLayout fills ulPrint with links to the report form, one per
' active layout. When pnlUDF initialises, CustomFields supplies OUDF rows that CreateHeaderUDF
' turns into labelled inputs and CreateLineUDF turns into gvList columns. Text spliced into SQL
' passes through EscapeSqlText, and each query runs against Session("dbName").
Imports Newtonsoft
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VB = Microsoft.VisualBasic
Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Inserts a line for the current transaction held in Session("transNo"), with quantity 1, for
    ''' the item code given.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim SQL As String = ""
        Dim DBase As BasePage = New BasePage
        Dim DT As DataTable = New DataTable

        Dim mPrice As Double = 0.0
        Dim mItemNme As String = ""
        Dim mItemGroup As String = ""
        Dim mUoMCode As String = ""
        Dim mExpenseAcct As String = ""

        ' The GL account comes from the issue type picked in cboType, not from the item, so
        ' cboType must be set before an item is added.
        SQL = "SELECT ifnull(i.unitprice,0) as unitprice,        ifnull(i.itmnme,'') as itmnme,        ifnull(i.inventoryUoM,'') as inventoryUoM, "
        SQL = SQL & "        ifnull(i.itmsgrpcod,'') as itmsgrpcod,        ifnull((select glaccount from goodsissuetype where typeCode = '" + EscapeSqlText(cboType.SelectedValue) + "'),'') as glAccount "
        SQL = SQL & "FROM ITEM i Where i.itmcode = '" + EscapeSqlText(mItemcode) + "'"
        DT = DBase.GetSQLQuery(SQL, Session("dbName"))
        ' If several rows match, the last one wins. If none match, the name, unit and account stay
        ' empty and the insert still runs.
        For Each DR1 In DT.Rows
            mPrice = DR1("unitprice")
            mItemNme = DR1("itmnme")
            mItemGroup = DR1("itmsgrpcod")
            mUoMCode = DR1("inventoryUoM")

            '//inventory
            mExpenseAcct = DR1("glAccount")
        Next

        '//Get #of Dimenstions
        Dim mDimension1 As String = ""
        Dim mDimension2 As String = ""
        Dim mDimension3 As String = ""
        Dim mDimension4 As String = ""
        Dim mDimension5 As String = ""

        Dim mOcrCode1 As String = "''"
        Dim mOcrCode2 As String = "''"
        Dim mOcrCode3 As String = "''"
        Dim mOcrCode4 As String = "''"
        Dim mOcrCode5 As String = "''"

        Dim DimDT As DataTable = New DataTable
        SQL = "Select dimName,       ifnull(dimActive,0) as dimActive,       ifnull(DimDesc,'') as DimDesc "
        SQL = SQL & "From dimension Order by dimcode "
        DimDT = DBase.GetSQLQuery(SQL, Session("dbName"))
        ' Only the five exact names "Dimension 1" to "Dimension 5" are mapped. A missing row
        ' leaves its variable as "", and CDbl("") throws below, so all five rows must exist.
        For Each DR In DimDT.Rows
            Select Case DR("dimName")
                Case "Dimension 1"
                    mDimension1 = DR("dimActive")
                Case "Dimension 2"
                    mDimension2 = DR("dimActive")
                Case "Dimension 3"
                    mDimension3 = DR("dimActive")
                Case "Dimension 4"
                    mDimension4 = DR("dimActive")
                Case "Dimension 5"
                    mDimension5 = DR("dimActive")
            End Select
        Next

        Dim rsOCR As DataTable

        ' An active dimension takes its value from a stored SQL text in qfields for module 31. An
        ' inactive one keeps the literal '' so the insert gets an empty string.
        If CDbl(mDimension1) = 1 Then
            rsOCR = New DataTable
            '//header OCR

            SQL = "SELECT queryString From qfields "
            SQL = SQL & "Where isActive=1 "
            SQL = SQL & "and moduleID = '" & CStr(31) & "' "
            SQL = SQL & "   and fieldName = 'ocrCode' "
            rsOCR = DBase.GetSQLQuery(SQL, Session("dbName"))
            ' The last matching qfields row wins. If none match, mOcrCode1 keeps the literal ''
            ' and acts like an inactive dimension.
            For Each DR2 In rsOCR.Rows
                mOcrCode1 = DR2("queryString")
            Next
            ' Placeholders are swapped for escaped values before the text is embedded. For
            ' example, "select c from t where i='@itemCode'" with item A1 becomes "select c from t
            ' where i='A1'".
            mOcrCode1 = Replace(mOcrCode1, "@itemCode", Trim(EscapeSqlText(mItemcode)))
            mOcrCode1 = Replace(mOcrCode1, "@usercd", Trim(EscapeSqlText(Session("usercd"))))
        Else
            mOcrCode1 = "''"
        End If

        ' Same pattern as dimension 1, reading the qfields row named ocrCode2.
        If CDbl(mDimension2) = 1 Then
            rsOCR = New DataTable
            '//header OCR

            SQL = "SELECT queryString From qfields "
            SQL = SQL & "Where isActive=1 "
            SQL = SQL & "and moduleID = '" & CStr(31) & "' "
            SQL = SQL & "   and fieldName = 'ocrCode2' "
            rsOCR = DBase.GetSQLQuery(SQL, Session("dbName"))
            For Each DR2 In rsOCR.Rows
                mOcrCode2 = DR2("queryString")
            Next
            mOcrCode2 = Replace(mOcrCode2, "@itemCode", Trim(EscapeSqlText(mItemcode)))
            mOcrCode2 = Replace(mOcrCode2, "@usercd", Trim(EscapeSqlText(Session("usercd"))))
        Else
            mOcrCode2 = "''"
        End If

        ' Same pattern, using qfields field ocrCode3.
        If CDbl(mDimension3) = 1 Then
            rsOCR = New DataTable
            '//header OCR

            SQL = "SELECT queryString From qfields "
            SQL = SQL & "Where isActive=1 "
            SQL = SQL & "and moduleID = '" & CStr(31) & "' "
            SQL = SQL & "   and fieldName = 'ocrCode3' "
            rsOCR = DBase.GetSQLQuery(SQL, Session("dbName"))
            For Each DR2 In rsOCR.Rows
                mOcrCode3 = DR2("queryString")
            Next
            mOcrCode3 = Replace(mOcrCode3, "@itemCode", Trim(EscapeSqlText(mItemcode)))
            mOcrCode3 = Replace(mOcrCode3, "@usercd", Trim(EscapeSqlText(Session("usercd"))))
        Else
            mOcrCode3 = "''"
        End If

        ' Same pattern, using qfields field ocrCode4.
        If CDbl(mDimension4) = 1 Then
            rsOCR = New DataTable
            '//header OCR

            SQL = "SELECT queryString From qfields "
            SQL = SQL & "Where isActive=1 "
            SQL = SQL & "and moduleID = '" & CStr(31) & "' "
            SQL = SQL & "   and fieldName = 'ocrCode4' "
            rsOCR = DBase.GetSQLQuery(SQL, Session("dbName"))
            For Each DR2 In rsOCR.Rows
                mOcrCode4 = DR2("queryString")
            Next
            mOcrCode4 = Replace(mOcrCode4, "@itemCode", Trim(EscapeSqlText(mItemcode)))
            mOcrCode4 = Replace(mOcrCode4, "@usercd", Trim(EscapeSqlText(Session("usercd"))))
        Else
            mOcrCode4 = "''"
        End If

        ' Same pattern, using qfields field ocrCode5.
        If CDbl(mDimension5) = 1 Then
            rsOCR = New DataTable
            '//header OCR

            SQL = "SELECT queryString From qfields "
            SQL = SQL & "Where isActive=1 "
            SQL = SQL & "and moduleID = '" & CStr(31) & "' "
            SQL = SQL & "   and fieldName = 'ocrCode5' "
            rsOCR = DBase.GetSQLQuery(SQL, Session("dbName"))
            For Each DR2 In rsOCR.Rows
                mOcrCode5 = DR2("queryString")
            Next
            mOcrCode5 = Replace(mOcrCode5, "@itemCode", Trim(EscapeSqlText(mItemcode)))
            mOcrCode5 = Replace(mOcrCode5, "@usercd", Trim(EscapeSqlText(Session("usercd"))))
        Else
            mOcrCode5 = "''"
        End If

        ' The five ocrCode values are not quoted. Each stored text is placed inside
        ' IFNULL((...),'') as a subquery, so the database runs it at insert time and a NULL result
        ' becomes ''. The value 1.0 formats as "1" in the quoted quantity, and both warehouse
        ' columns take the same cboFromWarehouse value.
        SQL = "Insert Into gissuel ( " &
        "transno,  " &
        "brcode,  " &
        "usercd,  " &
        "itemcd,  " &
        "itemnm,  " &
        "UoMCode,  " &
        "qty,  " &
        "lnstatus,  " &
        "fromwarehouse,  " &
        "wrhse,  " &
        "glAccount,  " &
        "dtAdded,  " &
        "ocrCode,  " &
        "ocrCode2,  " &
        "ocrCode3,  " &
        "ocrCode4,  " &
        "ocrCode5  " &
        ") Values ( " &
        " '" & EscapeSqlText(Session("transNo")) & "', " &
        " '" & EscapeSqlText(Session("brcode")) & "', " &
        " '" & EscapeSqlText(Session("usercd")) & "', " &
        " '" & EscapeSqlText(Trim(mItemcode)) & "', " &
        " '" & EscapeSqlText(Trim(mItemNme)) & "', " &
        " '" & EscapeSqlText(Trim(mUoMCode)) & "', " &
        " '" & 1.0 & "', " &
        " '', " &
        " '" & EscapeSqlText(cboFromWarehouse.SelectedValue) & "', " &
        " '" & EscapeSqlText(cboFromWarehouse.SelectedValue) & "', " &
        " '" & EscapeSqlText(mExpenseAcct) & "', " &
        " now(), " &
        " IFNULL((" & mOcrCode1 & "), ''), " &
        " IFNULL((" & mOcrCode2 & "), ''), " &
        " IFNULL((" & mOcrCode3 & "), ''), " &
        " IFNULL((" & mOcrCode4 & "), ''), " &
        " IFNULL((" & mOcrCode5 & "), '')" &
        ") "

        DBase.RunSQL(SQL, Session("dbName"))
    End Sub

    ''' <summary>
    ''' The list is cleared first, so repeated calls rebuild the menu instead of appending
    ''' duplicates.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim DBase As BasePage = New BeldeTix.BasePage
        Dim DT As DataTable = New DataTable
        Dim SQL As String = ""
        Dim strRes As String = ""
        ulPrint.Controls.Clear()

        SQL = "SELECT layoutID, " &
        "        layoutName FROM RPTLOUT Where isActive=1 " &
        "     and moduleID = '" & CStr(31) & "' " &
        "     and docType = 'I' "
        DT = DBase.GetSQLQuery(SQL, Session("dbName"))
        For Each DR In DT.Rows
            ' Each link opens the report form in a new window, passing module 31 as m, the layout
            ' ID as l and the current transaction number as t.
            strRes = "<li style='padding-6'>" &
            "        <a class='dropdown-item' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?" &
            "m=" & CStr(31) & "&l=" & DR("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " &
            "         <div class='dropdown-message small'>" & DR("layoutName") & "</div> " &
            "       </a> " &
            "       <div class='dropdown-divider'></div>  " &
            " </li> "
            Me.ulPrint.Controls.Add(New LiteralControl(strRes))
        Next
    End Sub

    ''' <summary>
    ''' Controls are built during Init so they are recreated on every request before posted values
    ''' are loaded. They are skipped when no database is set in the session.
    ''' </summary>
    Sub pnlUDF_Init(ByVal sender As Object, ByVal e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub

    ''' <summary>
    ''' Each control ID is its prefix plus aliasID, so aliasID values must be unique within the
    ''' table.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim DT As DataTable = New DataTable
        Dim strID As String = ""
        DT = (CustomFields(g_TableName))

        ' With no header fields, the side cell is hidden and the main cell takes the full width.
        If DT.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each DR In DT.Rows
            Dim newdivUDF = New HtmlGenericControl("div")
            newdivUDF.ID = "myDiv" & DR("aliasID")
            newdivUDF.Attributes.Add("class", "form-group")

            Dim lblValUDF As New Label
            lblValUDF.ID = "lblU_" & DR("aliasID") & ""
            lblValUDF.Text = DR("descr")

            lblValUDF.Attributes.Add("for", "txtU_" & DR("aliasID"))
            newdivUDF.Controls.Add(lblValUDF)

            ' Only validation types N and V get an input. Any other type adds just the label.
            Select Case DR("validationType")
                'Normal Input
                Case "N"
                    Dim txtValUDF As New TextBox
                    txtValUDF.ID = "txtU_" & DR("aliasID") & ""
                    txtValUDF.CssClass = "form-control"
                    txtValUDF.Text = ""
                    ' The datatype picks the input: A gives one line, T gives several lines, N
                    ' gives a number input, and D gives a date or time input by structuretype,
                    ' with date as the default. Other datatypes keep a plain text box.
                    Select Case DR("datatype")
                        Case "A"
                            txtValUDF.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtValUDF.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtValUDF.Attributes.Add("type", "number")
                        Case "D"
                            Select Case DR("structuretype")
                                Case "D"
                                    txtValUDF.Attributes.Add("type", "date")
                                Case "T"
                                    txtValUDF.Attributes.Add("type", "time")
                                Case Else
                                    txtValUDF.Attributes.Add("type", "date")
                            End Select
                    End Select
                    newdivUDF.Controls.Add(txtValUDF)
                    'Validated combo box
                Case "V"
                    Dim cboValUDF As New DropDownList
                    cboValUDF.ID = "cboU_" & DR("aliasID")
                    ' The list items come from PopulateDropDownUDF, using the row's tableID and
                    ' FieldID, and the first entry is preselected.
                    PopulateDropDownUDF(cboValUDF, DR("tableID"), DR("FieldID"))
                    cboValUDF.CssClass = "form-control"
                    cboValUDF.SelectedIndex = 0
                    newdivUDF.Controls.Add(cboValUDF)
            End Select

            pnlUDF.Controls.Add(newdivUDF)
        Next
    End Sub

    ''' <summary>
    ''' Adds one TemplateField per line field after gvList's existing columns, setting only the
    ''' header text from descr.
    ''' </summary>
    Public Sub CreateLineUDF()
        Dim DT As DataTable = New DataTable
        Dim DBase As BasePage = New BasePage
        Dim strID As String = ""

        Dim col As TemplateField

        DT = (CustomFields(g_TableNameLine))

        If DT.Rows.Count > 0 Then
            For Each DR In DT.Rows
                col = New TemplateField()
                col.HeaderText = DR("descr")
                gvList.Columns.Add(col)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the active OUDF definitions for the given table, with their type and validation
    ''' columns, for both the header and the line builders.
    ''' </summary>
    Function CustomFields(ByVal tableID As String) As DataTable
        Dim DT As DataTable = New DataTable
        Dim DBase As BasePage = New BasePage
        Dim SQL As String = ""
        SQL = "Select tableID, " &
        "       fieldID, " &
        "       aliasID, " &
        "       descr, " &
        "       datatype, " &
        "       structureType, " &
        "       typeSize, " &
        "       validationType, " &
        "       isActive, " &
        "       notNull from OUDF Where isActive = 1 " &
        "   and tableID = '" + EscapeSqlText(tableID) + "' "
        DT = DBase.GetSQLQuery(SQL, Session("dbName"))
        Return DT
    End Function

    ''' <summary>
    ''' Turns any value, including Nothing, into a string and escapes it with the MySQL helper so it
    ''' can sit inside a single-quoted SQL literal.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
