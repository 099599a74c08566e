' This partial page code moves picked dimension codes into transfer line textboxes and adds item
' lines to InventoryTransferl, either from checked search results or from a barcode lookup. It
' also builds the print layout menu and keeps a running list of selected serials. Each added line
' gets quantity 1, the session branch, user and database, and the two chosen warehouses. After
' items are added, SaveSession runs and the page redirects to its own URL, so the next request is
' a fresh GET instead of a postback.
Imports System.Math
Imports System.Web.UI
Imports MySql.Data.MySqlClient
Imports DBHelper
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Dynamic
Imports Newtonsoft.Json
Imports System.Web.UI.WebControls

Partial Public Class InventoryTransferForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The selected dimension row carries two hidden values: lblGvRow holds the index of the target
    ''' gvList row, and lblGvDimcoded holds which of five dimensions it is for. Cell 0 text goes
    ''' into the matching textbox; for example, dimcode "3" fills the control with ID txtOcrCode3.
    ''' Any value outside 1 to 5 leaves every textbox unchanged.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim VarCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lblDimCoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblDimRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' lblGvRow must hold a valid numeric row index of gvList, or CInt or the Rows indexer
        ' throws.
        Dim row As GridViewRow = gvList.Rows(CInt(lblDimRow.Text))
        Dim txtOcrCode0 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode1 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        Dim dimcode As String = lblDimCoded.Text
        Select Case dimcode
            Case 1
                txtOcrCode0.Text = VarCode
            Case 2
                txtOcrCode1.Text = VarCode
            Case 3
                txtOcrCode2.Text = VarCode
            Case 4
                txtOcrCode3.Text = VarCode
            Case 5
                txtOcrCode4.Text = VarCode
        End Select

        ' The dimension grid is emptied and hidden, and HideSearchDimension closes its popup on
        ' the client.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Each checked row in gvItemList becomes one new line through AddItem, even if that item is
    ''' already on the transfer.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each gvRow As Object In gvItemList.Rows
            Dim chkRow As CheckBox = TryCast(gvRow.Cells(0).FindControl("chkRow"), CheckBox)
            ' Cell text is HTML-encoded, so "&amp;" must become "&" before it is used as an item
            ' code.
            Dim itemcode As String = System.Web.HttpUtility.HtmlDecode(gvRow.Cells(1).Text)
            If chkRow.Checked = True Then
                AddItem(itemcode)
            End If
        Next

        txtSearchItem.Text = ""

        ' SaveSession must come before Response.Redirect, because the redirect ends the response
        ' and code after it would not run.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim strSQL As String = ""
        Dim base As New BasePage
        Dim dt As DataTable = New DataTable
        ' Backslashes and quotes in the scanned barcode are escaped for a MySQL string literal.
        ' Only the earliest-added active inventory item with that barcode is taken.
        strSQL = "Select itmcode From Item where barcode = '" + Replace(Replace(Trim(txtItemSerialNo.Text), "\", "\\"), "'", "''") + "' " + _
            "  and isactive =1  " + _
            "  and invntlItem = 1 Order by dtadded Limit 1"
        dt = base.GetSQLQuery(strSQL, Session("dbName"))
        ' Exit For keeps only the first row. If no item matches, nothing is added, but the session
        ' is still saved and the page still redirects.
        For Each dr As Object In dt.Rows
            AddItem(dr("itmcode"))
            Exit For
        Next

        txtSearchItem.Text = ""

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Reads the item's name and inventory unit of measure and then inserts one line. If the code
    ''' matches no item, the defaults stay empty and a line is still inserted with a blank name and
    ''' unit. If several rows match, the last one read wins.
    ''' </summary>
    Public Sub AddItem(mItemcode As String)
        Dim strSQL As String = ""
        Dim base As New BasePage
        Dim dt As DataTable = New DataTable

        Dim unitPrice As Double = 0

        Dim itemdesc As String = ""
        Dim itemgrp As String = ""
        Dim uom As String = ""

        strSQL = "SELECT ifnull(i.unitprice,0) as unitprice, " + _
                "       ifnull(i.itmnme,'') as itmnme, " + _
                "       ifnull(i.inventoryUoM,'') as inventoryUoM, " + _
                "        ifnull(i.itmsgrpcod,'') as itmsgrpcod" + _
                " FROM ITEM i" + _
                " Where i.itmcode = '" + Replace(mItemcode, "'", "''") + "'"

        dt = base.GetSQLQuery(strSQL, Session("dbName"))
        For Each row As Object In dt.Rows
            unitPrice = row("unitprice")
            itemdesc = row("itmnme")
            itemgrp = row("itmsgrpcod")
            uom = row("inventoryUoM")
        Next

        ' The line is stored with an empty transaction number and line status, tied to the session
        ' branch and user code. It has a fixed quantity of 1, with cboFromWarehouse as source and
        ' cboToWarehouse in wrhse.
        strSQL = "Insert Into InventoryTransferl ( transno,  brcode,  usercd,  itemcd," + _
                 "  itemnm,  UoMCode,  qty,  lnstatus,  fromWarehouse,  wrhse,  dtAdded " + _
                 " ) Values ( " + _
                 " '', " + _
                 " '" & Replace(CStr(Session("brcode")), "'", "''") & "', " & _
                 " '" & Replace(CStr(Session("usercd")), "'", "''") & "', " & _
                 " '" & Replace(Trim(mItemcode), "'", "''") & "', " & _
                 " '" & Replace(Trim(itemdesc), "'", "''") & "', " & _
                 " '" & Replace(Trim(uom), "'", "''") & "', " & _
                 " '" & 1 & "', " & _
                 " '', " & _
                 " '" & Replace(cboFromWarehouse.SelectedValue, "'", "''") & "', " & _
                 " '" & Replace(cboToWarehouse.SelectedValue, "'", "''") & "', " & _
                 " now() " & _
                 " ) "

        base.RunSQL(strSQL, Session("dbName"))
    End Sub

    ''' <summary>
    ''' ulPrint is cleared first, so calling this again rebuilds the menu instead of appending
    ''' duplicate entries.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim base As New BasePage
        Dim dt As DataTable = New DataTable
        Dim strSQL As String = ""
        Dim liList As String = ""

        ulPrint.Controls.Clear()

        strSQL = "SELECT layoutID," + _
           "         layoutName" + _
           " FROM RPTLOUT Where isActive=1 " + _
           "     and moduleID = '" & 66 & "' " + _
           "     and docType = 'I' "

        dt = base.GetSQLQuery(strSQL, Session("dbName"))
        For Each dr As Object In dt.Rows
            liList = "<li style='padding-6'>" + _
                      "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 66 & "&l=" & dr("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " + _
                                "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " + _
                                 "       </a> " + _
                                 "       <div class='dropdown-divider'></div>  " + _
                               " </li> "
            ulPrint.Controls.Add(New LiteralControl(liList))
        Next

    End Sub

    ''' <summary>
    ''' Serial search needs a selected line in gvList; without one the click does nothing.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        If gvList.SelectedRow Is Nothing Then Exit Sub
        searchSerialv()
    End Sub

    Sub searchSerialv()
        ' Cell 1 holds the item code and cell 7 the batch flag, which is uppercased. The line ID
        ' comes from the hidden label in cell 0.
        Dim paramItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim paramBatchYN As String = UCase(gvList.SelectedRow.Cells(7).Text)
        Dim lblLineID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim paramLineID As String = lblLineID.Text

        ' Merges the current check states in gvSerial into ListBox1. An unchecked row removes its
        ' serial (first match only), and a checked row adds it unless it is already listed. This
        ' lets ListBox1 collect selections across postbacks.
        For Each gvrow As GridViewRow In gvSerial.Rows
            If gvrow.RowType = DataControlRowType.DataRow Then
                Dim chk As CheckBox = TryCast((gvrow.Cells(0).FindControl("chkRow")), CheckBox)
                If chk.Checked = False Then
                    If ListBox1.Items.Count <> 0 Then 'remove Select in listbox 
                        If ListBox1.Items.Count = 1 And ListBox1.Items(0).ToString = gvrow.Cells(1).Text Then
                            ListBox1.Items.Clear()
                        Else
                            For i As Integer = 0 To ListBox1.Items.Count - 1 'remove if already selected based in listbox value
                                If ListBox1.Items(i).ToString = gvrow.Cells(1).Text Then
                                    ListBox1.Items.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    If chk.Checked = True Then
                        If ListBox1.Items.Count = 0 Then 'select serial
                            ListBox1.Items.Add(gvrow.Cells(1).Text)
                        Else
                            Dim ifExisting As Boolean = False
                            For i As Integer = 0 To ListBox1.Items.Count - 1
                                If ListBox1.Items(i).ToString = gvrow.Cells(1).Text Then
                                    ifExisting = True
                                End If
                            Next
                            If ifExisting = False Then
                                ListBox1.Items.Add(gvrow.Cells(1).Text)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' The merge runs before PopulateSerialAndBatches is called with the line's item,
        ' transaction number, batch flag and line ID.
        PopulateSerialAndBatches(paramItemCode, Session("transNo"), paramBatchYN, paramLineID)
        ' The label lists every serial in ListBox1 after a leading comma; for example, serials A
        ' and B give "Selected Serial Code/s:,A,B".
        lblSerialPopStat.Text = "Selected Serial Code/s:"
        For i As Integer = 0 To ListBox1.Items.Count - 1
            lblSerialPopStat.Text = lblSerialPopStat.Text + "," + ListBox1.Items(i).ToString
        Next
        ' ShowSerialPop reopens the serial popup on the client after the postback.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

End Class
