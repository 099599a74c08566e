' Sets up a sales order page: it fills the editable controls of each order line as the grid binds,
' and it prepares the form for a new or a saved order. OnRowDataBound runs once per grid row. For
' a line with a negative quantity it sets a blank, disabled warehouse, a tax list and a
' VAT-inclusive list. For any other line it queries warehouses, tax groups, units of measure with
' customer prices, and user-defined field editors. LoadData reads the order number from the query
' string, then either clears the form or loads the saved order, and sets each button's state from
' the status, approval status and creating user. Every session, text-box and label value placed
' into SQL text passes through EscapeSqlLiteral.
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization


Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

#Region "Declarations"

#End Region 'Declarations

#Region "System Defined"

    ''' <summary>
    ''' Data rows get their controls filled and header rows go to ShowAndHideDimension, while footer
    ''' and pager rows are left alone. Each data row runs its own tax-group query, and lines with a
    ''' non-negative quantity also run warehouse and unit queries, so the query count grows with the
    ''' number of lines.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim dtTax As New DataTable
        Dim DB As New BasePage
        Dim sqlQuery As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            If e.Row.RowIndex = 0 Then
                e.Row.Style.Add("height", "50px")

            End If
            'Add confirmation on Delete    
            Dim lb As LinkButton = DirectCast(e.Row.FindControl("lnkDelete"), LinkButton)
            ' The button's UniqueID is passed to confirmLineDelete, and the value the script
            ' returns decides whether the click goes ahead.
            lb.OnClientClick = "return confirmLineDelete(this,'" & lb.UniqueID & "');"

            Dim qty As TextBox = DirectCast(e.Row.FindControl("txtItemQty"), TextBox)

            'WAREHOUSE
            Dim cboWarehouse As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim TaxCode As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)

            Dim ucboUom As DropDownList = DirectCast(e.Row.FindControl("cboGvUom"), DropDownList)

            ' The item code comes from column index 1, so reordering the grid's columns changes
            ' which value feeds the price lookup in the unit query.
            Dim itemcode As String = e.Row.Cells(1).Text
            Dim lblUOM As Label = DirectCast(e.Row.FindControl("lblUOM"), Label)
            Dim txtUOM As TextBox = DirectCast(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = DirectCast(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnit As TextBox = DirectCast(e.Row.FindControl("txtItemsPerUnit"), TextBox)

            'VatInc
            Dim cboVATInc As DropDownList = DirectCast(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATInc As Label = DirectCast(e.Row.FindControl("lblVATInc"), Label)

            ' CDbl throws on quantity text that is empty or not numeric. A negative quantity takes
            ' a reduced path that skips the unit-of-measure and user-defined field setup.
            If CDbl(qty.Text) < 0 Then
                cboWarehouse.Enabled = False
                cboWarehouse.Items.Add(New ListItem("", ""))
                ' The blank item is appended to whatever the list already holds and then selected,
                ' so the locked warehouse shows as empty.
                cboWarehouse.Items.FindByValue("").Selected = True

                'TaxCode
                Dim dtTaxGrp As New DataTable
                ' The union puts a blank code first, and only active tax groups in category 'O'
                ' follow it.
                sqlQuery = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dtTaxGrp = DB.GetSQLQuery(sqlQuery, Session("dbName"))
                TaxCode.DataSource = dtTaxGrp
                TaxCode.DataTextField = "code"
                TaxCode.DataValueField = "code"
                TaxCode.DataBind()

                Dim taxcd As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' A saved tax code that is no longer listed is added, so FindByValue finds it.
                If TaxCode.Items.FindByValue(taxcd.ToString) Is Nothing Then TaxCode.Items.Add(New ListItem(taxcd, taxcd))
                ' A code added just above can always be found here, so selecting through
                ' FindByValue does not fail on a retired tax code.
                TaxCode.Items.FindByValue(taxcd.ToString).Selected = True
                'TaxCode

                'VatInc
                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("", ""))
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                ' lblVATInc must hold "", "Y" or "N", because SelectedValue throws for a value
                ' that is not in the list.
                cboVATInc.SelectedValue = lblVATInc.Text
                'VatInc
            Else
                Dim dt As New DataTable
                Dim filterWarehouse As String = ""
                ' The warehouse list is narrowed only when both session flags are "Y", and then
                ' only to warehouses under active control headers for the current user name.
                If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
                    filterWarehouse = "   and warehousecode in (SELECT l.whsecode " &
                                       "                       FROM warehousecontroll l " &
                                       "                        Left Join warehousecontrolh h on l.code=h.code " &
                                       "                        Where h.isActive = 1 " &
                                       "                         and h.username = '" & EscapeSqlLiteral(Session("usernm")) & "') "
                End If
                ' Warehouses whose name contains "variance" are excluded and main warehouses come
                ' first. Codes are upper-cased so they match the upper-cased saved code below.
                sqlQuery = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1    and (not warehousename like '%variance%' ) " & filterWarehouse & "Order by isMain desc, warehouseCode "
                dt = DB.GetSQLQuery(sqlQuery, Session("dbName"))
                cboWarehouse.DataSource = dt
                cboWarehouse.DataTextField = "warehouseCode"
                cboWarehouse.DataValueField = "warehouseCode"

                cboWarehouse.DataBind()

                Dim whcd As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                ' The saved warehouse must be in the filtered list. Unlike the tax code on
                ' negative lines, a missing value is not added here.
                cboWarehouse.SelectedValue = whcd.ToString

                'VatInc
                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("", ""))
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text
                'VatInc

                'Taxcode
                Dim dtTaxGrp As New DataTable
                sqlQuery = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='O') Order by Code "
                dtTaxGrp = DB.GetSQLQuery(sqlQuery, Session("dbName"))
                TaxCode.DataSource = dtTaxGrp
                TaxCode.DataTextField = "code"
                TaxCode.DataValueField = "code"
                TaxCode.DataBind()
                Dim taxcd As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' The saved tax code must be one of the active codes, because no missing code is
                ' added on this path.
                TaxCode.SelectedValue = taxcd.ToString
                'Taxcode

                If Trim(lblUOM.Text) = "-1" Then
                    txtUOM.Visible = True
                    ucboUom.Visible = False
                    txtItemsPerUnit.Enabled = True
                Else
                    txtUOM.Visible = False
                    ucboUom.Visible = True
                    txtItemsPerUnit.Enabled = False

                    Dim dtUom As New DataTable
                    ' sortGrp 0 places the blank option first, with base quantity 1 and price 0,
                    ' and the group's units follow in lineNum order. The price is the customer's
                    ' price-list price for this item at the session branch. It is the same for
                    ' every unit and becomes 0 when nothing matches.
                    sqlQuery = "(SELECT '' as UoMcode, " &
                               "'' as UoMName, " &
                               "1 as baseQty, " &
                               "0 as price, 0 as sortGrp, 0 as sortLine) " &
                               "Union " &
                               "(SELECT UoMCode, " &
                               "        UoMName, " &
                               "        baseQty,  " &
                               "        ifnull((SELECT  " &
                               "                  ifnull(p.price,0) as price " &
                               "               from Customer c " &
                               "               Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & EscapeSqlLiteral(Session("brcode")) & "' and p.itemcode = '" & EscapeSqlLiteral(itemcode) & "' " &
                               "               Where c.code = '" & EscapeSqlLiteral(txtCustomerCode.Text) & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " &
                               "FROM ugp1  " &
                               "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " &
                               "where ugp1.ugpEntry = '" & EscapeSqlLiteral(lblUOM.Text) & "' " &
                               ") Order by sortGrp, sortLine "
                    dtUom = DB.GetSQLQuery(sqlQuery, Session("dbName"))

                    ucboUom.Items.Clear()
                    Dim uom As String = Trim(txtUOM.Text)
                    For Each row In dtUom.Rows

                        Dim item As New ListItem()
                        item = New ListItem()
                        ' Each option's value packs the code, price and base quantity joined by
                        ' "<__>". For example, unit PCS with price 25 and base quantity 12 gives
                        ' "PCS<__>25<__>12", while the visible text is just "PCS".
                        item.Value = UCase(row("UoMcode")) & "<__>" & row("price") & "<__>" & row("baseQty")
                        item.Text = UCase(row("UoMcode"))
                        ' When the saved unit matches a row, ignoring case, it is rewritten into
                        ' the same packed form so that SelectedValue below can match an option
                        ' value.
                        If UCase(uom) = UCase(row("UoMcode")) Then
                            uom = UCase(uom) & "<__>" & row("price") & "<__>" & row("baseQty")
                        End If

                        ucboUom.Items.Add(item)
                    Next


                    ucboUom.SelectedValue = uom


                End If

                dt = Nothing
                ' Each user-defined line field is described by a row from CustomFields. Validation
                ' type "N" fills a text box named "txtU_" plus the alias, "V" fills a dropdown
                ' named "cboU_" plus the alias, and other types are left untouched. Values come
                ' from the bound row's "U_" plus alias column, which must exist there.
                dt = CustomFields(g_TableNameLine)
                For Each r As Object In dt.Rows
                    Select Case r.Item("validationType")
                        Case "N"
                            Dim txt As TextBox = CType(e.Row.FindControl("txtU_" & r.Item("aliasID")), TextBox)
                            txt.Text = (TryCast(e.Row.DataItem, DataRowView)).Row.Item("U_" & r.Item("aliasID")).ToString
                            txt.CssClass = "gvTextEdit"
                            ' The data type sets the input kind: "A" single line, "T" multi-line,
                            ' "N" an HTML number input, and "D" a time input when the structure
                            ' type is "T" and a date input otherwise.
                            Select Case r.Item("datatype")
                                Case "A"
                                    txt.TextMode = TextBoxMode.SingleLine
                                Case "T"
                                    txt.TextMode = TextBoxMode.MultiLine
                                Case "N"
                                    txt.Attributes.Add("type", "number")
                                Case "D"
                                    Select Case r.Item("structuretype")
                                        Case "D"
                                            txt.Attributes.Add("type", "date")
                                        Case "T"
                                            txt.Attributes.Add("type", "time")
                                        Case Else
                                            txt.Attributes.Add("type", "date")
                                    End Select
                            End Select
                        Case "V"
                            Dim cbo As DropDownList = CType(e.Row.FindControl("cboU_" & r.Item("aliasID")), DropDownList)
                            PopulateDropDownUDF(cbo, r.Item("tableID"), r.Item("FieldID"))
                            ' As with warehouses, the stored value must be one of the options that
                            ' PopulateDropDownUDF loaded, or SelectedValue throws.
                            cbo.SelectedValue = (TryCast(e.Row.DataItem, DataRowView)).Row.Item("U_" & r.Item("aliasID")).ToString
                            cbo.CssClass = "gvTextEdit"
                    End Select
                Next

            End If
        ElseIf e.Row.RowType = DataControlRowType.Header Then


            ShowAndHideDimension(e.Row, gvList)

        End If

    End Sub


#End Region 'SystemDefined

#Region "Methods"
    ''' <summary>
    ''' Converts any value with Convert.ToString, then escapes it with MySqlHelper.EscapeString for
    ''' use inside single-quoted SQL literals. It does not add the quotes itself, so every caller
    ''' wraps the result in quotes.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' A blank "id" in the query string means a new order, and any other value loads that saved
    ''' order.
    ''' </summary>
    Sub LoadData()
        txtTransNo.Text = Request.QueryString("id")
        If VB.Trim(txtTransNo.Text) = "" Then
            ClearFields()
            EnableFields(True)

            ' Both dates are filled from the server clock as MM/dd/yyyy, and the delivery date is
            ' left blank.
            Me.txtTransDate.Text = VB.Format(Now, "MM/dd/yyyy")
            Me.txtDeliveryDate.Text = ""
            Me.txtDocumentDate.Text = VB.Format(Now, "MM/dd/yyyy")
            Me.txtTransNo.Text = ""
            lblStatus.Text = "New"


            GetSession()


            'DELETE UNSAVED DATA
            If VB.Trim(txtCustomerCode.Text) = "" Then
                ' Unsaved lines are removed only when no customer code is present after GetSession
                ' runs.
                RemoveUnSavedLine()
            End If

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False

            ' lblStatus was set to "New" above, so on this path the print button always ends up
            ' disabled.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False

            Dim control As Button
            ' btnAddNew may not exist in ActionPanel, which is why the lookup is null-checked
            ' before use.
            control = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(control) Then
                control.Visible = False
            End If

            txtCustomerCode.Focus()

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False

            lnkSearchCustomer.Style("display") = "inline"
        Else

            ' The status checks below read labels after ViewData runs, so they must stay after
            ' that call.
            EnableFields(False)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()

            btnPost.Visible = False
            btnCancel.Visible = False

            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If


            btnClose.Visible = False

            btnBack.Visible = True

            Dim control As Button = Nothing
            control = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(control) Then

                control.Visible = True
            End If

            btnEdit.Visible = True
            If lblStatus.Text = "Closed" Then
                btnClose.Visible = False

                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnEdit.Enabled = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            lnkSearchCustomer.Style("display") = "none"

            btnCopyFrom.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False


            ' Any approval status other than blank or "For Edit" hides Edit and Close. The later
            ' blocks can override this: an Open order makes Close visible again, and a Draft makes
            ' Edit visible again.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False

                btnClose.Visible = False
                btnClose.Enabled = False
            End If

            If lblStatus.Text = "Open" Then

                btnClose.Visible = True
                btnClose.Enabled = True

                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If


                btnEdit.Enabled = True
            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                btnPost.Visible = True
            End If

            If lblStatus.Text = "Draft" Then
                btnEdit.Visible = True
                btnEdit.Enabled = True
            End If

        End If


        ' Lines are loaded for both new and saved orders, and the grid stays editable only while
        ' the order number is blank.
        PopulateItems(Nothing)

        If VB.Trim(txtTransNo.Text) = "" Then
            EnableDisableGvList(True)
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False

        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

        End If
    End Sub

#End Region 'Methods

End Class
