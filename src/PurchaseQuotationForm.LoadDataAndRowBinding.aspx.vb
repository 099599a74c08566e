' Runs the purchase quotation entry page: it sets the form up either as a new draft or as an
' existing transaction, fills the header drop-downs and each grid row's controls, and lets a draft
' be cancelled. LoadData branches on Session("transNo"), then calls PopulateItems and
' EnableDisableGvList, so whether the grid can be edited follows the same new-versus-existing
' test. As each grid row binds, OnRowDataBound loads the warehouse and tax code lists and the
' custom U_ field controls. It also passes the header row to ShowAndHideDimension, which relabels
' or hides the dimension columns. Every query goes through a new BasePage against the database
' named in Session("dbName").
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.Configuration
Imports System.Web.UI.WebControls
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page


#Region "DataEntry Module"



#End Region

    ''' <summary>
    ''' Rebuilds the payment terms list from active codes in code order, with a blank first entry so
    ''' that no term is preselected; each code serves as both text and value, and an empty result
    ''' leaves only the blank entry.
    ''' </summary>
    Public Sub PopulatePayentTerms()

        Dim dt As New DataTable
        Dim dbBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = dbBase.GetSQLQuery(strSQL, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        cboPaymentTerms.Items.Add(New ListItem("", ""))
        For Each row In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next

    End Sub

    ''' <summary>
    ''' Deletes only line rows whose transNo is empty and whose branch and user match the session,
    ''' so lines under a saved transaction number are untouched, then returns to the quotation list
    ''' page.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Dim strSQL As String = ""
        Dim dbBase As New BasePage

        strSQL = "Delete from PurchaseQuotationl " & _
                    "Where transNo='" & "" & "' " & _
                    "       and brCode = '" & Session("brcode") & "'" & _
                    "       and usercd = '" & Session("usercd") & "'"
        dbBase.RunSQL(strSQL, Session("dbName"))

        Response.Redirect("PurchaseQuotationListForm.aspx")

    End Sub
    ''' <summary>
    ''' With no user code in session the user is sent to the login page, and Response.Redirect ends
    ''' the response there, so the master page labels below are only filled for a signed-in user;
    ''' mTitle becomes the module caption.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String) 'inputparam = text displayed
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblLabel As New Label

        lblLabel = Page.Master.FindControl("lblName")
        lblLabel.Text = Session("usernm")
        lblLabel = Page.Master.FindControl("lblBranch")
        lblLabel.Text = Session("brnme")
        lblLabel = Page.Master.FindControl("lblDepartment")
        lblLabel.Text = Session("departmentName")
        lblLabel = Page.Master.FindControl("lblModule")
        lblLabel.Text = mTitle 'display text on label

    End Sub

    Public Sub LoadData()


        ' An empty transNo in session means a new quotation: fields are cleared and enabled, dates
        ' default to today as MM/dd/yyyy, a new number is generated, and only Post and Cancel are
        ' offered, together with the vendor search link.
        If Session("transNo") = "" Then

            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""

            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = False
            txtvendorCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            lnkSearchvendor.Style("display") = "inline"
        Else
            ' Existing quotation: fields are locked, the number comes from the session and
            ' ViewData fills the form; the Closed check below reads lblStatus only after ViewData
            ' has run.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False

            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnClose.Visible = True
            btnAddNew.Visible = True
            If lblStatus.Text = "Closed" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchvendor.Style("display") = "none"
        End If

        ' Runs for both branches; afterwards the grid is made editable only for a new quotation,
        ' using the same session test as above.
        PopulateItems()


        If Session("transNo") = "" Then
            EnableDisableGvList(True)

        Else
            EnableDisableGvList(False)

        End If
    End Sub

    ''' <summary>
    ''' Called for every grid row as it binds. Each data row queries the warehouse and tax code
    ''' lists again, so a 20-line grid issues at least 40 list queries.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)

        Dim dt As New DataTable
        Dim dbBase As New BasePage
        Dim strSQL As String = ""
        Dim ddlWarehouse As DropDownList

        If e.Row.RowType = DataControlRowType.DataRow Then

            ddlWarehouse = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim dtWarehouse As New DataTable
            ' The first SELECT supplies a blank choice and the second adds active warehouses whose
            ' name does not contain 'variance'. Each is shown as code-name, e.g. 'WH1-Main Store',
            ' with the code as the value.
            strSQL = "(select '' as warehouseCode, '' as warehouseName) UNION " & _
                        "(select warehouseCode, concat(warehouseCode,'-',warehousename) as warehousename from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode) "
            dtWarehouse = dbBase.GetSQLQuery(strSQL, Session("dbName"))
            ddlWarehouse.DataSource = dtWarehouse
            ddlWarehouse.DataTextField = "warehouseName"
            ddlWarehouse.DataValueField = "warehouseCode"
            ddlWarehouse.DataBind()

            '----U_ FIELD-------------------------
            dtWarehouse = Nothing
            ' Builds each user-defined line field from the rows CustomFields returns.
            ' validationType N uses the text box txtU_<aliasID> and V uses the drop-down
            ' cboU_<aliasID>, and both are filled from the row's U_<aliasID> column. Any other
            ' validation type is skipped.
            dtWarehouse = CustomFields(g_TableNameLine)
            For Each fieldRow In dtWarehouse.Rows
                Select Case fieldRow("validationType")
                    Case "N"
                        Dim txtBox As TextBox = CType(e.Row.FindControl("txtU_" & fieldRow("aliasID")), TextBox)
                        txtBox.Text = TryCast(e.Row.DataItem, System.Data.DataRowView).Row.Item("U_" & fieldRow("aliasID")).ToString
                        txtBox.CssClass = "gvTextEdit"
                        ' datatype picks the input kind: A is single line, T is multi-line and N
                        ' is a browser number input. D becomes a date or time input by
                        ' structuretype, falling back to date. Any other datatype keeps the text
                        ' box as declared.
                        Select Case fieldRow("datatype")
                            Case "A"
                                txtBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtBox.Attributes.Add("type", "number")
                            Case "D"
                                Select Case fieldRow("structuretype")
                                    Case "D"
                                        txtBox.Attributes.Add("type", "date")
                                    Case "T"
                                        txtBox.Attributes.Add("type", "time")
                                    Case Else
                                        txtBox.Attributes.Add("type", "date")
                                End Select
                        End Select

                    Case "V"
                        Dim dropDown As DropDownList = CType(e.Row.FindControl("cboU_" & fieldRow("aliasID")), DropDownList)
                        PopulateDropDownUDF(dropDown, fieldRow("tableID"), fieldRow("FieldID"))
                        dropDown.SelectedValue = TryCast(e.Row.DataItem, System.Data.DataRowView).Row.Item("U_" & fieldRow("aliasID")).ToString
                        dropDown.CssClass = "gvTextEdit"
                End Select

            Next
            '----------------------------------------------------

            Dim WarehouseCode As String = CType(e.Row.FindControl("lblWrhse"), Label).Text
            ' The saved warehouse code comes from the row's lblWrhse label. If the list no longer
            ' offers it, for example an inactive or variance warehouse, it is appended so the row
            ' still shows its saved value; otherwise FindByValue below would return Nothing and
            ' the Selected assignment would fail.
            If ddlWarehouse.Items.FindByValue(WarehouseCode) Is Nothing Then ddlWarehouse.Items.Add(New ListItem(WarehouseCode, WarehouseCode))
            ddlWarehouse.Items.FindByValue(WarehouseCode).Selected = True


            'Tax Code
            Dim dropTaxDownList As DropDownList
            dropTaxDownList = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim dtTaxCode As New DataTable
            ' Tax codes are a blank entry plus active tax groups in category 'I'. The saved code
            ' from lblTaxCode is appended in the same way when missing, before it is selected.
            strSQL = "(select '' as code) Union " & _
                        "(select code from taxgroup where isactive=1 and category='I') Order by Code "
            dtTaxCode = dbBase.GetSQLQuery(strSQL, Session("dbName"))
            dropTaxDownList.DataSource = dtTaxCode
            dropTaxDownList.DataTextField = "code"
            dropTaxDownList.DataValueField = "code"
            dropTaxDownList.DataBind()
            Dim taxCode As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
            If dropTaxDownList.Items.FindByValue(taxCode) Is Nothing Then dropTaxDownList.Items.Add(New ListItem(taxCode, taxCode))
            dropTaxDownList.Items.FindByValue(taxCode).Selected = True


        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ' Header cells hold the default dimension captions, which ShowAndHideDimension renames
            ' or hides.
            ShowAndHideDimension(e.Row, gvList)
        End If

    End Sub

    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)

        Dim dt As New DataTable
        Dim dbBase As New BasePage
        Dim strSQL As String = ""

        Dim dim1Active As String = ""
        Dim dim2Active As String = ""
        Dim dim3Active As String = ""
        Dim dim4Active As String = ""
        Dim dim5Active As String = ""

        Dim dim1Desc As String = ""
        Dim dim2Desc As String = ""
        Dim dim3Desc As String = ""
        Dim dim4Desc As String = ""
        Dim dim5Desc As String = ""

        ' ifnull turns a NULL flag into 0 and a NULL description into empty text, so a NULL
        ' dimActive hides that column.
        strSQL = "Select dimName, " & _
            "      ifnull(dimActive,0) as dimActive, " & _
            "      ifnull(DimDesc,'') as DimDesc From dimension Order by dimcode "
        dt = dbBase.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the names 'Dimension 1' to 'Dimension 5' are kept, and a later row with the same
        ' name overwrites an earlier one. A dimension absent from the table keeps an empty flag,
        ' which the test below treats as inactive.
        For Each row In dt.Rows
            Select Case row("dimName")
                Case "Dimension 1"
                    dim1Active = row("dimActive")
                    dim1Desc = row("DimDesc")
                Case "Dimension 2"
                    dim2Active = row("dimActive")
                    dim2Desc = row("DimDesc")
                Case "Dimension 3"
                    dim3Active = row("dimActive")
                    dim3Desc = row("DimDesc")
                Case "Dimension 4"
                    dim4Active = row("dimActive")
                    dim4Desc = row("DimDesc")
                Case "Dimension 5"
                    dim5Active = row("dimActive")
                    dim5Desc = row("DimDesc")
            End Select
        Next

        ' i is the cell position and is used as the column index, so header cells must line up
        ' one-to-one with gv.Columns. Example: if the fourth header cell reads 'Dimension 2' and
        ' that flag is 0, gv.Columns(3) is hidden; with flag 1 and description 'Project', the
        ' header reads 'Project'.
        Dim i As Integer = 0
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                Case "Dimension 1"
                    If dim1Active = "1" Then
                        cell.Text = dim1Desc
                    Else
                        gv.Columns(i).Visible = False
                    End If

                Case "Dimension 2"
                    If dim2Active = "1" Then
                        cell.Text = dim2Desc
                    Else
                        gv.Columns(i).Visible = False
                    End If

                Case "Dimension 3"
                    If dim3Active = "1" Then
                        cell.Text = dim3Desc
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 4"
                    If dim4Active = "1" Then
                        cell.Text = dim4Desc
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 5"
                    If dim5Active = "1" Then
                        cell.Text = dim5Desc
                    Else
                        gv.Columns(i).Visible = False
                    End If

            End Select
            i = i + 1
        Next

    End Sub

End Class
