Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Web

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports System.Web.Services



Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Switches every line control in gvList between editable and read-only, and sets its CSS class
    ''' to "gvTextEdit" or "gvText" to match. LoadData calls it after PopulateItems binds the grid,
    ''' so it acts on the rows just bound. Each row must contain every control looked up below,
    ''' because a missing one leaves TryCast with Nothing and setting Enabled then throws.
    ''' </summary>
    Sub EnableDisableGvList(mEnable As Boolean)
        For Each r In gvList.Rows

            Dim txtGvQty As TextBox = TryCast(r.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim cboGvUom As DropDownList = TryCast(r.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim cboGvWarehouse As DropDownList = TryCast(r.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim cboGvReason As DropDownList = TryCast(r.Cells(0).FindControl("cboGvReason"), DropDownList)
            Dim txtOcrCode As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim txtUOM As TextBox = TryCast(r.Cells(0).FindControl("txtUOM"), TextBox)
            Dim txtlblUOM As Label = TryCast(r.Cells(0).FindControl("lblUOM"), Label)
            Dim txtItemsPerUnit As TextBox = TryCast(r.Cells(0).FindControl("txtItemsPerUnit"), TextBox)

            cboGvReason.Enabled = mEnable
            txtGvQty.Enabled = mEnable
            cboGvWarehouse.Enabled = mEnable
            cboGvUom.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            txtUOM.Enabled = mEnable
            txtItemsPerUnit.Enabled = mEnable

            ' Custom line fields are read again for each grid row. Each field with validationType
            ' "N" needs a txtU_ textbox in the row and each "V" field a cboU_ dropdown, because
            ' CType of a missing control gives Nothing and the Enabled line throws. Other
            ' validation types get no change.
            Dim tblCustomFields As New DataTable
            tblCustomFields = CustomFields(g_TableNameLine)
            For Each rFld In tblCustomFields.Rows
                Select Case rFld("validationType")
                    Case "N"
                        Dim txtCustomFields As TextBox = CType(r.FindControl("txtU_" & rFld("aliasID")), TextBox)
                        txtCustomFields.Enabled = mEnable
                    Case "V"
                        Dim cboCustomFields As DropDownList = CType(r.FindControl("cboU_" & rFld("aliasID")), DropDownList)
                        cboCustomFields.Enabled = mEnable
                    Case Else

                End Select
            Next


            If mEnable = True Then


                For Each rFld In tblCustomFields.Rows
                    Select Case rFld("validationType")
                        Case "N"
                            Dim txtCustomFields As TextBox = CType(r.FindControl("txtU_" & rFld("aliasID")), TextBox)
                            txtCustomFields.CssClass = "gvTextEdit"
                        Case "V"
                            Dim cboCustomFields As DropDownList = CType(r.FindControl("cboU_" & rFld("aliasID")), DropDownList)
                            cboCustomFields.CssClass = "gvTextEdit"
                        Case Else

                    End Select
                Next

                ' This check runs after ItemsPerUnit was enabled along with the other controls, so
                ' it decides the final state: only a line whose lblUOM reads "-1" keeps
                ' ItemsPerUnit editable.
                If Trim(txtlblUOM.Text) = "-1" Then
                    txtItemsPerUnit.Enabled = True
                Else
                    txtItemsPerUnit.Enabled = False
                End If


                ' Non-numeric entries are reset to 0 before the CDbl calls below, which would
                ' throw on them; for example, a blank quantity becomes "0".
                If IsNumeric(txtItemsPerUnit.Text) = False Then
                    txtItemsPerUnit.Text = 0
                End If

                If IsNumeric(txtGvQty.Text) = False Then
                    txtGvQty.Text = 0
                End If

                If IsNumeric(txtDiscount.Text) = False Then
                    txtDiscount.Text = 0
                End If


                ' The pattern adds thousands separators and keeps up to six decimals without
                ' trailing zeros; for example, 1234.5 shows as "1,234.5" and 0 shows as "0".
                txtItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(txtItemsPerUnit.Text))
                txtGvQty.Text = String.Format("{0:###,##0.######}", CDbl(txtGvQty.Text))

                cboGvReason.CssClass = "gvTextEdit"
                txtGvQty.CssClass = "gvTextEdit"
                txtGvQty.CssClass = "gvTextEdit"
                cboGvWarehouse.CssClass = "gvTextEdit"
                txtDiscount.CssClass = "gvTextEdit"
                cboGvUom.CssClass = "gvTextEdit"
                txtOcrCode.CssClass = "gvTextEdit"
                txtOcrCode2.CssClass = "gvTextEdit"
                txtOcrCode3.CssClass = "gvTextEdit"
                txtOcrCode4.CssClass = "gvTextEdit"
                txtOcrCode5.CssClass = "gvTextEdit"
                txtUOM.CssClass = "gvTextEdit"
                txtItemsPerUnit.CssClass = "gvTextEdit"


            Else
                txtGvQty.CssClass = "gvText"
                txtGvQty.CssClass = "gvText"
                cboGvWarehouse.CssClass = "gvText"
                cboGvReason.CssClass = "gvText"
                cboGvUom.CssClass = "gvText"
                txtOcrCode.CssClass = "gvText"
                txtOcrCode2.CssClass = "gvText"
                txtOcrCode3.CssClass = "gvText"
                txtOcrCode4.CssClass = "gvText"
                txtOcrCode5.CssClass = "gvText"
                txtUOM.CssClass = "gvText"
                txtItemsPerUnit.CssClass = "gvText"

                For Each rFld In tblCustomFields.Rows
                    Select Case rFld("validationType")
                        Case "N"
                            Dim txtCustomFields As TextBox = CType(r.FindControl("txtU_" & rFld("aliasID")), TextBox)
                            txtCustomFields.CssClass = "gvText"
                        Case "V"
                            Dim cboCustomFields As DropDownList = CType(r.FindControl("cboU_" & rFld("aliasID")), DropDownList)
                            cboCustomFields.CssClass = "gvText"
                        Case Else

                    End Select
                Next


            End If


        Next

        ' These page-level controls are set once after the loop. Column 8, Add Item and serial
        ' entry are shown or enabled only while lines can be edited.
        gvList.Columns(8).Visible = mEnable
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable


    End Sub
    ''' <summary>
    ''' EnableEdit "False" is the value LoadData reads on a new return as "grid unlocked", so the
    ''' grid stays editable after the next postback. Edit List is disabled and Apply Changes enabled
    ''' while editing.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Session("EnableEdit") = "False"
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True


    End Sub

    ''' <summary>
    ''' Backslashes are doubled and single quotes doubled, so the value stays one string literal
    ''' inside single quotes. For example, O'Neil\ becomes O''Neil\\.
    ''' </summary>
    Private Shared Function SqlEscape(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click

        Dim dtDim As New DataTable
        Dim objDB As New BasePage
        Dim sqlstring As String = ""

        ' The search text matches a prcCode prefix or any part of prcName, limited to the
        ' dimension in txtDimCode. txtRow comes back in every result as iRow, carrying the gvList
        ' row number through the popup.
        sqlstring = "select prcCode as prcCode, " & _
                    "       prcName, " & _
                    "       dimcode,  " & _
                    "       '" & SqlEscape(txtRow.Text) & "' as iRow " & _
                    " From costcenter  " & _
                    "where (prcCode like '" & SqlEscape(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%'    " & _
                    "or prcName like '%" & SqlEscape(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')    " & _
                    "and dimcode='" & SqlEscape(txtDimCode.Text) & "' Order by prcName "

        dtDim = objDB.GetSQLQuery(sqlstring, Session("dbName"))

        gvDimensionList.DataSource = dtDim
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True

        ' The results are bound during a postback, so a script registered for this response
        ' reopens the search popup to show them.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)


    End Sub

    ''' <summary>
    ''' Copies the chosen cost-centre code into one of the five ocrCode textboxes of a gvList row.
    ''' lblGvDimcoded picks which box and lblGvRow gives the row; for example, dimension "3" on row
    ''' 2 writes txtOcrCode3 of gvList.Rows(2). A dimension value outside 1 to 5 leaves the row
    ''' unchanged.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged

        Dim selectedValue As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim mDimCoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim mRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' mRow.Text is converted to an index implicitly, so it must be a numeric index within
        ' gvList.Rows or this line throws.
        Dim mGridView As GridViewRow = gvList.Rows(mRow.Text)

        Dim txtOcrCode As TextBox = TryCast(mGridView.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(mGridView.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(mGridView.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(mGridView.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(mGridView.Cells(0).FindControl("txtOcrCode5"), TextBox)

        Select Case CType(mDimCoded.Text, String)
            Case "1"
                txtOcrCode.Text = selectedValue
            Case "2"

                txtOcrCode2.Text = selectedValue
            Case "3"

                txtOcrCode3.Text = selectedValue
            Case "4"

                txtOcrCode4.Text = selectedValue
            Case "5"

                txtOcrCode5.Text = selectedValue
        End Select


        ' The result grid is unbound and hidden so an old search does not show the next time the
        ' popup opens, and a script then closes the popup.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

End Class
