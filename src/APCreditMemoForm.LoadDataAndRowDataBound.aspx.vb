' Sets up an accounts payable credit memo page and fills its line grid. LoadData chooses a mode
' from Session("transNo") and Session("EditMode"): a new document gets fresh dates and a generated
' number, an existing one is loaded read-only, and edit mode reopens an existing one for changes.
' It sets buttons, the vendor search link and grid editability to match. OnRowDataBound runs for
' each grid row, filling its dropdowns from database lookups (tax groups, warehouses, units of
' measure, user-defined fields) and selecting the row's saved values. Both methods share Session
' keys such as dbName, brcode, usercd and EnableEdit.
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web
Imports System.Web.Services

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Works in three stages: a branch for new versus existing documents, then a grid-editability
    ''' block, then an edit-mode block. The edit-mode block runs last, so for an existing document
    ''' in edit mode its settings override those made earlier in the view branch.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

            ' The new number is generated before GetSession, and the vendor check below reads its
            ' result, so GetSession must run first.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()

            ' When GetSession leaves no vendor code, RemoveUnSavedLine is called.
            If Trim(txtVendorCode.Text) = "" Then
                RemoveUnSavedLine()
            End If

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True

            ' lblStatus was set to "New" a few lines above, so printing stays disabled unless
            ' GetSession changes the status.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            ' btnAddNew is looked up inside ActionPanel and may not be found; TryCast gives
            ' Nothing for a missing or non-Button control, and the check skips it.
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If

            txtVendorCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchVendor.Style("display") = "inline"
        Else
            ' Existing document: fields and the number and date boxes are locked, then ViewData
            ' fills the status, approval and added-by labels that the checks below read.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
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
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = True
            End If
            btnEdit.Visible = True

            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            lnkSearchVendor.Style("display") = "none"
            btnCopyFrom.Enabled = False
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            ' Any approval status other than empty or "For Edit" hides and disables both Edit and
            ' Close.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If
            ' An Open document keeps Edit disabled. A Draft can be posted only by the user
            ' recorded in lblAddedByUser, and only with an empty, "Approved" or "For Edit"
            ' approval status.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = False
                btnClose.Enabled = False
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = False
            ElseIf (lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And (lblAddedByUser.Text = Session("usercd"))) Then
                btnPost.Visible = True
            End If
        End If
        ' PopulateItems runs in both branches, before grid editability is set.
        PopulateItems()

        ' New document: when EnableEdit is "True" the grid and Apply Changes are locked; otherwise
        ' the grid is editable. An existing document always starts with a locked grid.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            Else
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            End If
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

        ' Applies only to an existing document in edit mode. It reopens fields and the grid and
        ' shows Post, Save as Draft and Cancel, while keeping Copy From disabled and the vendor
        ' search hidden.
        If (Trim(Session("EditMode")) = "True" And Session("transNo") <> "") Then
            EnableFields(True)

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            btnCopyFrom.Enabled = False
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If
            btnEdit.Visible = False
            lnkSearchVendor.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If
    End Sub

    ''' <summary>
    ''' Called for each grid row as it binds. Data rows get their dropdowns filled and set to the
    ''' row's saved values. Header rows are passed to ShowAndHideDimension.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim BasePage As New BasePage
        Dim strSql As String = ""

        If (e.Row.RowType = DataControlRowType.DataRow) Then
            Dim txtItemQty As TextBox = CType(e.Row.FindControl("txtItemQty"), TextBox)
            Dim cboGvWarehouse As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim cboGvTaxCode As DropDownList = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim cboGvUom As DropDownList = CType(e.Row.FindControl("cboGvUom"), DropDownList)
            ' The item code comes from the text of the row's second cell. It feeds the price
            ' lookup in the unit-of-measure query.
            Dim itemCode As String = e.Row.Cells(1).Text
            Dim lblUoM As Label = CType(e.Row.FindControl("lblUOM"), Label)
            Dim txtUoM As TextBox = CType(e.Row.FindControl("txtUOM"), TextBox)
            Dim lblItemsPerUnit As Label = CType(e.Row.FindControl("lblItemsPerUnit"), Label)
            Dim txtItemsPerUnit As TextBox = CType(e.Row.FindControl("txtItemsPerUnit"), TextBox)
            Dim cboGvWtax As DropDownList = CType(e.Row.FindControl("cboGvWtax"), DropDownList)
            Dim lblGvWtax As Label = CType(e.Row.FindControl("lblGvWtax"), Label)
            Dim cboVATInc As DropDownList = CType(e.Row.FindControl("cboVATInc"), DropDownList)
            Dim lblVATInc As Label = CType(e.Row.FindControl("lblVATInc"), Label)

            ' The quantity text is compared as a number. Example: "-2" takes this branch, so the
            ' warehouse list holds only a disabled blank entry. Tax, withholding and VAT-inclusive
            ' lists are still filled, and the unit-of-measure setup below is skipped.
            If txtItemQty.Text < 0 Then
                cboGvWarehouse.Enabled = False

                cboGvWarehouse.Items.Add(New ListItem("", ""))
                cboGvWarehouse.Items.FindByValue("").Selected = True

                dt = New DataTable
                ' The union puts a blank code first, so a line with no tax code can still be shown
                ' and selected.
                strSql = "(select '' as code) " _
                & "Union (select code from taxgroup where isactive=1 and category='I') Order by Code "
                dt = BasePage.GetSQLQuery(strSql, Session("dbName"))
                cboGvTaxCode.DataSource = dt
                cboGvTaxCode.DataTextField = "code"
                cboGvTaxCode.DataValueField = "code"
                cboGvTaxCode.DataBind()
                Dim tempItemCode As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                ' FindByValue returns Nothing when the saved tax code is not an active item tax
                ' group, so such a code is added to the list to keep the row's saved value.
                If IsNothing(cboGvTaxCode.Items.FindByValue(tempItemCode)) Then
                    cboGvTaxCode.Items.Add(New ListItem(tempItemCode, tempItemCode))
                End If
                ' After the add above, FindByValue always finds the code, so Selected is never set
                ' on Nothing.
                cboGvTaxCode.Items.FindByValue(tempItemCode).Selected = True

                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                ' Withholding and VAT-inclusive lists hold only "Y" and "N", and the row's label
                ' value is selected as is.
                cboGvWtax.SelectedValue = lblGvWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

            Else
                Dim dt2 As New DataTable

                ' Active warehouses whose names do not contain "variance", main warehouses first,
                ' then by code, upper-cased to match the upper-cased saved code below.
                strSql = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1 " _
                & "   and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
                dt2 = BasePage.GetSQLQuery(strSql, Session("dbName"))

                cboGvWarehouse.DataSource = dt2
                cboGvWarehouse.DataTextField = "warehouseCode"
                cboGvWarehouse.DataValueField = "warehouseCode"
                cboGvWarehouse.DataBind()

                dt2 = Nothing

                ' User-defined line fields: validation type "N" uses a text box typed by its data
                ' type, and "V" uses a dropdown filled by PopulateDropDownUDF. Either control
                ' shows the row's "U_" plus aliasID column value.
                dt2 = CustomFields(g_TableNameLine)
                For Each row In dt2.Rows
                    Dim validationType_ As Object = row("validationType")
                    If validationType_ = "N" Then
                        Dim txtU_ As TextBox = CType(e.Row.FindControl("txtU_" & row("aliasID")), TextBox)
                        txtU_.Text = CStr((TryCast(e.Row.DataItem, DataRowView)).Row.Item("U_" & row("aliasID")).ToString())
                        txtU_.CssClass = "gvTextEdit"
                        Select Case row("datatype")
                            Case "A"
                                txtU_.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtU_.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtU_.Attributes.Add("type", "number")
                            Case "D"
                                ' For date fields, structure type "T" renders a time input; "D"
                                ' and any other value render a date input.
                                Select Case row("structuretype")
                                    Case "D"
                                        txtU_.Attributes.Add("type", "date")
                                    Case "T"
                                        txtU_.Attributes.Add("type", "time")
                                    Case Else
                                        txtU_.Attributes.Add("type", "date")
                                End Select
                        End Select
                    ElseIf validationType_ = "V" Then
                        Dim cboU_ As DropDownList = CType(e.Row.FindControl("cboU_" & row("aliasID")), DropDownList)
                        PopulateDropDownUDF(cboU_, row("tableID"), row("FieldID"))
                        cboU_.SelectedValue = CStr((TryCast(e.Row.DataItem, DataRowView)).Row.Item("U_" & row("aliasID")).ToString())
                        cboU_.CssClass = "gvTextEdit"
                    End If
                Next


                Dim warehouseCode As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                ' Both sides are upper-cased, so case differences between the saved warehouse and
                ' the list do not matter. A saved code that is no longer an active, non-variance
                ' warehouse is added to the list to keep the row's saved value.
                If IsNothing(cboGvWarehouse.Items.FindByValue(warehouseCode)) Then
                    cboGvWarehouse.Items.Add(New ListItem(warehouseCode, warehouseCode))
                End If
                cboGvWarehouse.Items.FindByValue(warehouseCode).Selected = True


                dt = New DataTable
                strSql = "(select '' as code) " _
                      & "Union (select code from taxgroup where isactive=1 and category='I') Order by Code "
                dt = BasePage.GetSQLQuery(strSql, Session("dbName"))
                cboGvTaxCode.DataSource = dt
                cboGvTaxCode.DataTextField = "code"
                cboGvTaxCode.DataValueField = "code"
                cboGvTaxCode.DataBind()
                Dim TaxCode As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
                cboGvTaxCode.SelectedValue = TaxCode

                cboGvWtax.Items.Clear()
                cboGvWtax.Items.Add(New ListItem("Yes", "Y"))
                cboGvWtax.Items.Add(New ListItem("No", "N"))
                cboGvWtax.SelectedValue = lblGvWtax.Text

                cboVATInc.Items.Clear()
                cboVATInc.Items.Add(New ListItem("Yes", "Y"))
                cboVATInc.Items.Add(New ListItem("No", "N"))
                cboVATInc.SelectedValue = lblVATInc.Text

                ' lblUoM holds the item's unit-of-measure group entry. "-1" switches the row to a
                ' free-text unit with an editable items-per-unit box. Any other value uses the
                ' unit dropdown and locks items-per-unit.
                If Trim(lblUoM.Text) = "-1" Then
                    txtUoM.Visible = True
                    cboGvUom.Visible = False
                    txtItemsPerUnit.Enabled = True

                Else
                    txtUoM.Visible = False
                    cboGvUom.Visible = True
                    txtItemsPerUnit.Enabled = False


                    Dim dt3 As New DataTable


                    ' Builds the unit list: a blank row (sort group 0, base quantity 1, price 0)
                    ' and then the group's units in line order. Each unit's price comes from the
                    ' vendor's price list for the session branch and this item, or 0 when none
                    ' matches. Backslashes and single quotes in the embedded values are doubled
                    ' before they go into the SQL literals.
                    strSql = "(SELECT '' as UoMcode, '' as UoMName, 1 as baseQty, 0 as price, 0 as sortGrp, 0 as sortLine) " _
                & "Union " _
                & "(SELECT UoMCode,  " _
                & "        UoMName,  " _
                & "        baseQty,  " _
                & "         ifnull((SELECT   " _
                & "                  ifnull(p.price,0) as price " _
                & "               from Vendor c  " _
                & "               Left Join prclst p  on c.listnum=p.pricelist and p.brcode = '" & Replace(Replace(Session("brcode"), "\", "\\"), "'", "''") & "' and p.itemcode = '" & Replace(Replace(itemCode, "\", "\\"), "'", "''") & "' " _
                & "               Where c.code = '" & Replace(Replace(txtVendorCode.Text, "\", "\\"), "'", "''") & "'),0) as price, 1 as sortGrp, ugp1.lineNum as sortLine " _
                & "FROM ugp1  " _
                & "Left Join uom on ugp1.UoMEntry = uom.UoMEntry " _
                & "where ugp1.ugpEntry = '" & Replace(Replace(lblUoM.Text, "\", "\\"), "'", "''") & "' " _
                & ") Order by sortGrp, sortLine "
                    dt3 = BasePage.GetSQLQuery(strSql, Session("dbName"))

                    cboGvUom.Items.Clear()
                    Dim tempUoM As String = Trim(txtUoM.Text)
                    For Each rowUoM In dt3.Rows
                        Dim item As New ListItem
                        item = New ListItem()
                        With item
                            ' Each value packs code, price and base quantity joined by "<__>".
                            ' Example: code "box", price 50, baseQty 12 gives value
                            ' "BOX<__>50<__>12" and text "BOX".
                            .Value = UCase(rowUoM("UoMcode")) & "<__>" & rowUoM("price") & "<__>" & rowUoM("baseQty")
                            .Text = UCase(rowUoM("UoMcode"))
                        End With
                        ' The saved unit text is turned into the same packed form so that
                        ' SelectedValue can match an item. An empty saved unit matches the blank
                        ' first row and becomes "<__>0<__>1".
                        If UCase(tempUoM) = UCase(rowUoM("UoMcode")) Then
                            tempUoM = UCase(tempUoM) & "<__>" & rowUoM("price") & "<__>" & rowUoM("baseQty")
                        End If


                        cboGvUom.Items.Add(item)
                    Next
                    cboGvUom.SelectedValue = tempUoM
                End If

            End If

        ElseIf (e.Row.RowType = DataControlRowType.Header) Then
            ' Header rows go to ShowAndHideDimension together with gvList.
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub


End Class
