' Drives the goods issue page's line grid. It switches the grid's line inputs between editable and
' read-only, searches cost centers for one dimension and writes the chosen code into one grid row,
' and adds items either from checked search results or by barcode. The dimension search puts the
' target grid row index into each result row, so the selection handler knows which line to fill.
' Both item-adding paths call AddItem, then SaveSession, then redirect to the same URL, so the new
' lines must be in session state before the page reloads.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient
Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Every custom line field of type "N" must have a txtU_ TextBox, and every field of type "V" a
    ''' cboU_ DropDownList, in each grid row; otherwise setting Enabled hits a null control. Other
    ''' validation types are left alone.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each r As Object In gvList.Rows
            Dim txtQty As TextBox = TryCast(r.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim txtOcrCode As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim txtUnitPrice As TextBox = TryCast(r.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim txtGlAccount As TextBox = TryCast(r.Cells(0).FindControl("txtGlAccount"), TextBox)
            txtUnitPrice.Enabled = mEnable
            txtGlAccount.Enabled = mEnable
            txtQty.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            Dim dtUDF As New DataTable
            ' The custom field list is fetched again for every grid row, and that one table drives
            ' all three loops for the row.
            dtUDF = CustomFields(g_TableNameLine)
            For Each d As Object In dtUDF.Rows
                Select Case d("validationType")
                    Case "N"
                        Dim txt As TextBox = CType(r.FindControl("txtU_" & d("aliasID")), TextBox)
                        txt.Enabled = mEnable
                    Case "V"
                        Dim ddl As DropDownList = CType(r.FindControl("cboU_" & d("aliasID")), DropDownList)
                        ddl.Enabled = mEnable
                End Select
            Next
            ' Only the custom field controls switch CSS class, to gvTextEdit when editable and
            ' gvText when not; the fixed textboxes change only their Enabled state.
            If mEnable Then
                For Each d As Object In dtUDF.Rows
                    Select Case d("validationType")
                        Case "N"
                            Dim txt As TextBox = CType(r.FindControl("txtU_" & d("aliasID")), TextBox)
                            txt.CssClass = "gvTextEdit"
                        Case "V"
                            Dim ddl As DropDownList = CType(r.FindControl("cboU_" & d("aliasID")), DropDownList)
                            ddl.CssClass = "gvTextEdit"
                    End Select
                Next
            Else
                For Each d As Object In dtUDF.Rows
                    Select Case d("validationType")
                        Case "N"
                            Dim txt As TextBox = CType(r.FindControl("txtU_" & d("aliasID")), TextBox)
                            txt.CssClass = "gvText"
                        Case "V"
                            Dim ddl As DropDownList = CType(r.FindControl("cboU_" & d("aliasID")), DropDownList)
                            ddl.CssClass = "gvText"
                    End Select
                Next
            End If
        Next
        ' Column 7 is shown only while editing, and column 8 stays hidden either way.
        gvList.Columns(7).Visible = mEnable
        gvList.Columns(8).Visible = False

        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable
        btnAddItem.Visible = mEnable
    End Sub
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sqlSelect As String = ""
        ' The text of txtRow is returned as a constant iRow column, so every result carries the
        ' grid row to fill. Backslashes are doubled before escaping because LIKE treats a
        ' backslash as its own escape. For example, input A\B becomes A\\B, is escaped to A\\\\B,
        ' reads as A\\B in the literal, and LIKE then matches the text A\B. The code is matched as
        ' a prefix and the name as a substring.
        sqlSelect = "select prcCode as prcCode,        prcName,        dimcode,         '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " & _
            " From costcenter " & _
            " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%'   " & _
            " or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " & _
            "   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' Order by prcName "
        dt = bp.GetSQLQuery(sqlSelect, Session("dbName"))
        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Reopens the search popup on the client after the postback has rebound the results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        ' The code written into the line is the plain text of cell 0 of the selected result.
        Dim dummy As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim dimcode As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim mRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' The row index comes from the iRow value and is used directly as an index into
        ' gvList.Rows.
        Dim gvRow As Integer = CInt(mRow.Text)

        Dim r As GridViewRow = gvList.Rows(gvRow)
        Dim txtOcrCode As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(r.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' A dimension value of 3 fills txtOcrCode3. Values outside 1–5 leave the row unchanged.
        Select Case dimcode.Text
            Case 1
                txtOcrCode.Text = dummy
            Case 2
                txtOcrCode2.Text = dummy
            Case 3
                txtOcrCode3.Text = dummy
            Case 4
                txtOcrCode4.Text = dummy
            Case 5
                txtOcrCode5.Text = dummy
        End Select
        ' Clears and hides the results so that stale matches do not reappear on the next postback.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each r In gvItemList.Rows
            Dim chkRow As CheckBox = TryCast(r.Cells(0).FindControl("chkRow"), CheckBox)
            ' Bound cell text arrives HTML-encoded, so an item code shown as "A&amp;B" is decoded
            ' back to "A&B" before it is added.
            Dim dummy As String = System.Web.HttpUtility.HtmlDecode(r.Cells(1).Text)
            If chkRow.Checked Then
                AddItem(dummy)
            End If
        Next
        txtSearchItem.Text = ""
        ' SaveSession must run before the redirect, because Response.Redirect ends the response,
        ' and the reloaded page must find the added lines in session.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sqlSelect As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable
        ' The barcode must match exactly, and only active inventory items qualify. The earliest
        ' added match wins. If nothing matches, no item is added, but the session is still saved
        ' and the page still redirects.
        sqlSelect = "Select itmcode From Item " & _
            "where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "' " & _
            "  and isactive =1  " & _
            "  and invntlItem = 1 Order by dtadded Limit 1"
        dt = bp.GetSQLQuery(sqlSelect, Session("dbName"))
        For Each r In dt.Rows
            AddItem(r("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
End Class
