' Handles postbacks for the invoice page's lookup popups and for adding items. The dimension and
' warranty searches query the session's database, bind the results to grids and send script to
' reopen the popup. The row index in txtRow links a popup to the gvList row that receives a chosen
' warranty. Checked item codes, or a code found by barcode, go to AddItem.
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Services
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

#Region "Search Dimension"

    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dtList As New DataTable
        Dim oBasePage As New BasePage
        Dim sSQL As String = ""
        ' Backslashes are doubled before escaping because LIKE treats a backslash as an escape
        ' character, so a typed backslash matches literally. Codes match by prefix and names match
        ' anywhere, both limited to the dimension in txtDimCode. The row index comes back as iRow,
        ' so every result carries its target row.
        sSQL = "select prcCode as prcCode, " & _
               "       prcName, " & _
               "       dimcode,  " & _
               "       '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow  " & _
               "From costcenter  " & _
               "where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%'  " & _
               "  or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')  " & _
               "  and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' " & _
               "Order by prcName "
        dtList = oBasePage.GetSQLQuery(sSQL, CStr(Session("dbName")))
        gvDimensionList.DataSource = dtList
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' The script reopens the popup after the postback re-renders the page.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub


#End Region

#Region "Search Warranty"

    Protected Sub btnSearchWarranty_Click(sender As Object, e As EventArgs) Handles btnSearchWarranty.Click
        Dim dtList As New DataTable
        Dim oBasePage As New BasePage
        Dim sSQL As String = ""
        sSQL = "select  TmpltName from contracttemplate where  TmpltName  like '" & MySqlHelper.EscapeString(Trim(txtSearchWarranty.Text).Replace("\", "\\")) & "%' "
        dtList = oBasePage.GetSQLQuery(sSQL, CStr(Session("dbName")))
        gvWarranty.DataSource = dtList
        gvWarranty.DataBind()
        gvWarranty.Visible = True
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchWarranty();", True)
    End Sub

    Protected Sub OnSelectedWarrantyIndexChanged(sender As Object, e As EventArgs) Handles gvWarranty.SelectedIndexChanged
        Dim sWarranty As String = HttpUtility.HtmlDecode(gvWarranty.SelectedRow.Cells(0).Text)
        ' txtRow must hold a valid gvList row index, and CInt throws on non-numeric text.
        Dim lvRow As GridViewRow = gvList.Rows(CInt(txtRow.Text))
        Dim txt As TextBox = TryCast(lvRow.Cells(0).FindControl("txtWarranty"), TextBox)
        txt.Text = sWarranty


        ' Unbinding and hiding the grid leaves no stale results for the next search.
        gvWarranty.DataSource = Nothing
        gvWarranty.DataBind()

        gvWarranty.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchWarranty();", True)


    End Sub


#End Region

#Region "Select/Add Items To ARInvoice"
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click

        ' Each checkbox is cleared after its row is read, so a checked row is added once and the
        ' grid returns unchecked.
        For Each row In gvItemList.Rows
            Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            Dim sCode As String = HttpUtility.HtmlDecode(row.Cells(1).Text)

            If chkRow.Checked Then
                AddItem(sCode)
            End If
            chkRow.Checked = False
        Next
        txtSearchItem.Text = ""

        PopulateItems(Nothing)

    End Sub
#End Region

#Region "Add Item By Serial No"
    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click

        Dim sSQL As String = ""
        Dim oBasePage As New BasePage
        Dim dtItem As New DataTable
        sSQL = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'  " & _
                " and isactive =1   " & _
                " and salesItem = 1 Order by dtadded Limit 1"
        dtItem = oBasePage.GetSQLQuery(sSQL, CStr(Session("dbName")))
        ' Only the first row is used: with Order by dtadded Limit 1, that is the earliest-added
        ' active sales item with this barcode, and an empty result adds nothing.
        For Each row In dtItem.Rows
            AddItem(row("itmcode"))
            Exit For
        Next row
        txtSearchItem.Text = ""
        ' Session state is saved first because Response.Redirect ends the response by default, so
        ' nothing after it runs.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

#End Region


End Class
