' Drives a web form for receiving goods against purchase orders, keyed by session values such as
' grpotransNo, brcode, usercd and dbName that every query and mode check reads. LoadData picks the
' mode. An empty grpotransNo starts a new receipt, clears lines staged with an empty transaction
' number through RemoveUnSavedLine and unlocks editing. A set grpotransNo shows the saved receipt
' read-only unless EditMode reopens it. Button visibility follows lblStatus and lblApprovalStatus,
' and the row-bound handlers fill a nested grid inside each parent row by querying with that row's
' data key, while ValidateDimension reports the first required dimension left blank on a line.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper used by LoadData to generate the next receipt number for a new form.
    ''' </summary>
    Dim u As New Utilities

    ''' <summary>
    ''' Deletes work this user left unfinished, chosen by lblStatus. For a Draft it removes the
    ''' draft header, its lines and its GRPO serials; otherwise it removes only lines and serials
    ''' staged with an empty transaction number, which is how the new-receipt query in
    ''' OnRowDataBound finds unsaved rows.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim mSQLQuery As String = ""
        Dim m As New BasePage

        '--Remove unsaved line
        If lblStatus.Text = "Draft" Then
            ' Draft headers are matched by branch and adding user as well as the number, so
            ' another user's draft with the same number is left alone.
            mSQLQuery = "Delete from grpoh Where draftNo='" & SqlText(Session("transno")) & "' " & _
                        "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                        "       and addedByUser = '" & SqlText(Session("usercd")) & "'"
            m.RunSQL(mSQLQuery, Session("dbName"))

            ' Lines are keyed by transNo and usercd, unlike the header, which uses draftNo and
            ' addedByUser.
            mSQLQuery = "Delete from grpol Where transNo='" & SqlText(Session("transno")) & "' " & _
                        "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                        "       and usercd = '" & SqlText(Session("usercd")) & "'"
            m.RunSQL(mSQLQuery, Session("dbName"))

            mSQLQuery = "Delete from grpol Where transNo='" & SqlText(Session("transno")) & "' " & _
                        "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                        "       and usercd = '" & SqlText(Session("usercd")) & "'"
            m.RunSQL(mSQLQuery, Session("dbName"))

            '--Delete Serial
            mSQLQuery = "Delete From serialtrans " & _
                        "Where fromModule='GRPO'      and transno='" & SqlText(Session("grpotransNo")) & "'" & _
                        "      and addedByUser = '" & SqlText(Session("usercd")) & "' "
        Else
            '--No Unsave Line
            mSQLQuery = "Delete from grpol Where transNo=''        and brCode = '" & SqlText(Session("brcode")) & "'" & _
                        "       and usercd = '" & SqlText(Session("usercd")) & "'"
            ' An empty transNo marks lines entered on a new form before a number is saved; only
            ' this branch and user's lines are removed.
            m.RunSQL(mSQLQuery, Session("dbName"))

            mSQLQuery = "Delete From serialtrans Where fromModule='GRPO'      and transno=''       and addedByUser = '" & SqlText(Session("usercd")) & "' "
        End If

        ' Runs whichever serialtrans delete the branch built last; both branches only assign that
        ' query and rely on this single call to execute it.
        m.RunSQL(mSQLQuery, Session("dbName"))
    End Sub


    ''' <summary>
    ''' Adds the Add New button at run time; since it is not in the markup, its Click reaches
    ''' btnAddNew_Click only on a request where this runs again before postback events are raised,
    ''' and LoadData has to find it with FindControl.
    ''' </summary>
    Sub CreateButtons()
        Dim ButtonAddNew As New Button
        ButtonAddNew.ID = "btnAddNew"
        ButtonAddNew.Text = "Add New"    'Add a NEW button
        AddHandler ButtonAddNew.Click, AddressOf Me.btnAddNew_Click
        ActionPanel.Controls.Add(ButtonAddNew)
    End Sub

    Sub InitiatePageDisplay(mTitle As String)
        ' A missing or empty usercd sends the user to the login page; Response.Redirect ends the
        ' response here, so the header labels below are filled only for signed-in sessions.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mLabel As New Label
        ' Each label is looked up on the master page by ID; the master must contain all four,
        ' since CType of a missing control yields Nothing and setting Text on it throws.
        mLabel = CType(Me.Page.Master.FindControl("lblName"), Label)
        mLabel.Text = Session("usernm")

        mLabel = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = Session("brnme")

        mLabel = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = Session("departmentName")

        mLabel = CType(Me.Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle
    End Sub


    ''' <summary>
    ''' Sets fields and buttons for one of three modes. The first branch handles a new receipt, the
    ''' second a saved one shown read-only; after PopulateItems the grid lock is set per mode, and
    ''' the EditMode block at the end runs last so its settings override the view branch.
    ''' </summary>
    Sub LoadData()
        ' Late-bound comparison treats a missing session value as equal to the empty string, so a
        ' first visit with no grpotransNo also opens as new.
        If Session("grpotransNo") = "" Then
            '--New
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            ' The proposed number comes from GenerateNumber for module GRPO on table grpoh in this
            ' branch and database.
            txtTransNo.Text = u.GenerateNumber("GRPO", Session("brcode"), "grpoh", Session("dbname"), Session("usercd"), False)
            txtExpirationDate.Text = Format(Now, "MM/dd/yyyy")
            lblStatus.Text = "New"
            GetSession()
            ' With no vendor chosen yet, leftover lines and serials from an earlier unfinished
            ' entry are discarded before PopulateItems runs.
            If Trim(txtVendorCode.Text) = "" Then
                RemoveUnSavedLine()
            End If
            btnPost.Visible = True
            ' Post starts disabled only when the Q_GRPORequireUpload setting is exactly Y.
            If Session("Q_GRPORequireUpload") = "Y" Then
                btnPost.Enabled = False
            Else
                btnPost.Enabled = True
            End If
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False


            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False

            ' TryCast and the IsNothing check tolerate a request where CreateButtons has not added
            ' the button.
            Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False  'Invisible Button
            End If

            txtVendorCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchCustomer.Style("display") = "inline"

            ' Add Item is shown only when the Q_GRPOShowAddItem setting is exactly Y.
            If Session("Q_GRPOShowAddItem") = "Y" Then
                btnAddItem.Visible = True
            Else
                btnAddItem.Visible = False
            End If
        Else
            '--View
            EnableFields(False)
            ' The saved number is shown, and number and date are locked so the record key cannot
            ' change while viewing.
            txtTransNo.Text = Session("grpotransNo")
            txtTransNo.Enabled = False      '--Disable txtTransNo
            txtTransDate.Enabled = False    '--Disable txtTransDate

            ' These calls run before the label checks below, which read lblStatus,
            ' lblApprovalStatus and lblAddedByUser as they stand after this sequence.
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

            Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If
            btnEdit.Visible = True

            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style("display") = "none"
            btnCopyFrom.Enabled = False


            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False


            ' Any approval status other than empty or For Edit hides and disables Edit and Close;
            ' for example Approved blocks Edit here even on a Draft.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If

            ' An Open receipt cannot be edited or closed from this page.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = False
                btnClose.Enabled = False
                btnEdit.Enabled = False

                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                ' Post reappears only for a Draft the current user added whose approval is empty,
                ' Approved or For Edit; a draft added by another user stays without Post.
                btnPost.Visible = True
            End If
        End If

        ' PopulateItems runs after the mode is set and before the grid lock below, which decides
        ' whether gvList rows can be edited.
        PopulateItems()
        If Session("grpotransNo") = "" Then
            ' On a new receipt, EnableEdit of True locks the grid and leaves only Edit List
            ' enabled; any other value keeps rows editable with Apply Changes.
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = True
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

        ' EditMode reopens a saved receipt; because this block runs last it overrides the view
        ' settings above, enabling fields, Post, Save as Draft, Cancel and the grid while hiding
        ' Add New and Edit. It has no effect on a new receipt.
        If Trim(Session("EditMode")) = "True" And Session("grpotransNo") <> "" Then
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

            Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False  'Invisible Button
            End If
            btnEdit.Visible = False

            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If
    End Sub


    ''' <summary>
    ''' Fills the nested gvRawmaterials grid inside each gvList data row with raw-material lines
    ''' whose bomID equals that row's data key and whose bomClass is RM; header and footer rows are
    ''' skipped.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim mTable As New Data.DataTable
        Dim m As New BasePage
        Dim mSQLQuery As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The parent key is compared against ifnull(bomID,'0'), so lines without a bomID match
            ' a parent whose key is 0.
            Dim ID As String = gvList.DataKeys(e.Row.RowIndex).Value.ToString()
            Dim gv As GridView = TryCast(e.Row.FindControl("gvRawmaterials"), GridView)
            ' A new receipt reads lines staged with empty transno and lnstatus for this branch and
            ' user, reports openQty as the full qty, and counts only this user's serials, looked
            ' up with the trimmed grpotransNo, which is empty here.
            If Session("grpotransNo") = "" Then
                ' noOfSerial is 0 when manageItemBy is missing or None; otherwise it sums qty of
                ' active GRPO serial rows for the item, so three active rows of qty 1 give 3 and
                ' no rows give 0 through Ifnull. MySQL format returns grouped text, so unit price
                ' 1234.5 with qty 2 shows totalPrice as 2,469.00.
                mSQLQuery = "select p.serNo, " & _
                        "       p.itemcd, " & _
                        "       p.itemnm, " & _
                        "       p.qty, " & _
                        "       p.qty as openQty, " & _
                        "       ifnull(p.UoMCode,'') as UoMCode, " & _
                        "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                        "       format((ifnull(p.unitPrice,0) * p.qty),2) as totalPrice, " & _
                        " " & _
                        "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                        "       (Case Ifnull(i.manageItemBy,'None') " & _
                        "           When 'None' then 0 " & _
                        "           Else Ifnull((" & _
                        "                       Select sum(qty) " & _
                        "                        From serialtrans " & _
                        "                         where itemcode = p.itemcd " & _
                        "                               and isActive = '1' " & _
                        "                               and fromModule = 'GRPO' " & _
                        "                               and transNo = '" & SqlText(Trim(Session("grpotransNo"))) & "' " & _
                        "                               and addedByUser = '" & SqlText(Trim(Session("usercd"))) & "' " & _
                        "                      ),0)" & _
                        "       End) as noOfSerial, " & _
                        "       ifnull(p.bomID,'0') as bomID, " & _
                        "       ifnull(p.bomClass,'') as bomClass, " & _
                        "       p.grpolID " & _
                        " From grpol p" & _
                        " Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno=''" & _
                        "       and p.lnstatus=''" & _
                        "       and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                        "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & SqlText(ID) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by grpolID "
            Else
                ' A saved receipt is filtered by transaction number and by the same bomID and
                ' bomClass conditions, and serials from any user are counted.
                mSQLQuery = "select p.serNo, " & _
                        "       p.itemcd, " & _
                        "       p.itemnm, " & _
                        "       p.qty, " & _
                        "       ifnull(p.openQty,0) as openQty, " & _
                        "       ifnull(p.UoMCode,'') as UoMCode, " & _
                        "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                        "       format((ifnull(p.unitPrice,0) * p.qty),2) as totalPrice, " & _
                        " " & _
                        "       Ifnull(i.manageItemBy,'None') as manageItemBy, " & _
                        "       (Case Ifnull(i.manageItemBy,'None') " & _
                        "           When 'None' then 0 " & _
                        "           Else Ifnull((" & _
                        "                       Select sum(qty) " & _
                        "                        From serialtrans " & _
                        "                         where itemcode = p.itemcd " & _
                        "                               and isActive = '1' " & _
                        "                               and fromModule = 'GRPO' " & _
                        "                               and transNo = '" & SqlText(Trim(Session("grpotransNo"))) & "' " & _
                        "                      ),0)" & _
                        "       End) as noOfSerial, " & _
                        "       ifnull(p.bomID,'0') as bomID, " & _
                        "       ifnull(p.bomClass,'') as bomClass, " & _
                        "       p.grpolID " & _
                        " From grpol p" & _
                        " Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno='" & SqlText(Session("grpotransNo")) & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & SqlText(ID) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by grpolID "
            End If
            ' The result is bound at once to this row's nested grid, so gvRawmaterials must exist
            ' in the row template.
            mTable = m.GetSQLQuery(mSQLQuery, Session("dbName"))

            gv.DataSource = mTable
            gv.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Copies the header checkbox state to every chkRow in gvCopyFrom, so checking it selects all
    ''' copy sources and unchecking clears them.
    ''' </summary>
    Protected Sub chkAll_CheckedChanged(sender As Object, e As EventArgs)
        Dim chk As CheckBox = DirectCast(sender, CheckBox)
        Dim row As GridViewRow = DirectCast(chk.NamingContainer, GridViewRow)
        Dim parentgrid As GridView = DirectCast(row.Parent.Controls(0).NamingContainer, GridView)
        For Each r As GridViewRow In gvCopyFrom.Rows
            Dim chkRow As CheckBox = DirectCast(r.Cells(0).FindControl("chkRow"), CheckBox)
            chkRow.Checked = chk.Checked
        Next
    End Sub

    ''' <summary>
    ''' Each gvCopyFrom row is keyed by a purchase order number; its nested gvLine grid lists that
    ''' order's lines with open quantity, unit price and polID.
    ''' </summary>
    Protected Sub OnRowDataBoundLine(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim transno As String = gvCopyFrom.DataKeys(e.Row.RowIndex).Value.ToString()
            Dim gv As GridView = TryCast(e.Row.FindControl("gvLine"), GridView)
            gv.DataSource = GetPOLine(String.Format("select transno, itemcd, itemnm, openqty, unitprice,polID from purchaseorderl where transno ='{0}'", SqlText(transno)))
            gv.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Runs the given SQL against the session database and returns the rows; values inside the
    ''' query must already be escaped by the caller, as OnRowDataBoundLine does with SqlText.
    ''' </summary>
    Function GetPOLine(query As String) As Data.DataTable
        Dim m As New BasePage

        Return m.GetSQLQuery(query, Session("dbName"))
    End Function

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    ''' <summary>
    ''' Returns False with mMessage naming the first required dimension left blank on gvRow, or True
    ''' otherwise. The dimension table says which of the five dimensions are active and gives the
    ''' label used in the message.
    ''' </summary>
    Public Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim mTable As New Data.DataTable
        Dim m As New BasePage
        Dim mSQLQuery As String = ""

        Dim mDim1 As String = ""
        Dim mDim2 As String = ""
        Dim mDim3 As String = ""
        Dim mDim4 As String = ""
        Dim mDim5 As String = ""
        Dim mDim1Mandatory As String = ""
        Dim mDim2Mandatory As String = ""
        Dim mDim3Mandatory As String = ""
        Dim mDim4Mandatory As String = ""
        Dim mDim5Mandatory As String = ""

        ' The five entry textboxes come from the line being checked, gvRow, not from the rows the
        ' loop below walks.
        Dim textOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim textOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim textOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim textOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim textOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        '-Get Dimension
        mSQLQuery = "Select dimName,  " & _
                    "      ifnull(dimActive,0) as dimActive, " & _
                    "      ifnull(DimDesc,'') as DimDesc " & _
                    "From dimension Order by dimcode "
        mTable = m.GetSQLQuery(mSQLQuery, Session("dbName"))

        ' Rows are matched by exact dimName; other names are ignored, and a dimension absent from
        ' the table keeps an empty flag and is never required. The ifnull in the query turns a
        ' null dimActive into 0.
        For Each dr In mTable.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    mDim1 = dr("dimActive")
                    mDim1Mandatory = dr("DimDesc")
                Case "Dimension 2"
                    mDim2 = dr("dimActive")
                    mDim2Mandatory = dr("DimDesc")
                Case "Dimension 3"
                    mDim3 = dr("dimActive")
                    mDim3Mandatory = dr("DimDesc")
                Case "Dimension 4"
                    mDim4 = dr("dimActive")
                    mDim4Mandatory = dr("DimDesc")
                Case "Dimension 5"
                    mDim5 = dr("dimActive")
                    mDim5Mandatory = dr("DimDesc")
            End Select
        Next

        ' A dimension is enforced only when its flag is 1 and gv has a column whose header is that
        ' dimension's name; with Dimension 2 active and such a column present, a blank txtOcrCode2
        ' returns False with a message built from its DimDesc.
        For Each r As GridViewRow In gv.Rows
            Dim mcellno As Integer = gv.Columns.Count - 1
            'At Line Level
            For i As Integer = 0 To mcellno
                Select Case gv.Columns(i).HeaderText
                    Case "Dimension 1"
                        If mDim1 = "1" Then
                            If Trim(textOcrCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDim1Mandatory & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If mDim2 = "1" Then
                            If Trim(textOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDim2Mandatory & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If mDim3 = "1" Then
                            If Trim(textOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDim3Mandatory & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If mDim4 = "1" Then
                            If Trim(textOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDim4Mandatory & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If mDim5 = "1" Then
                            If Trim(textOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDim5Mandatory & "."
                                Return False
                            End If
                        End If
                End Select
            Next
            ' Exit For ends the outer loop after its first pass, so the column check runs once
            ' whatever the row count, and a grid with no rows skips it and returns True.
            Exit For
        Next

        Return True
    End Function


End Class
