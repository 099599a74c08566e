' Handles postbacks on the customer form for the business-partner group checkboxes, the city box
' and the tax selection. Each group checkbox stores its state as the string "1" or "0" in its own
' session entry. When a box is checked, the handler also asks the browser to run
' ShowSearchCustomer. Tax status and tax group code form a cascade: changing the status rebuilds
' the code list from the TaxGroup table, and choosing a code then fills in its name. Both tax
' queries run through a new BasePage against the database named in Session("dbName").
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json

Partial Public Class CustomerForm
    Inherits System.Web.UI.Page

    Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    ''' <summary>
    ''' The seven handlers below follow the same pattern, with session key BPGroupN holding the text
    ''' "1" or "0" rather than a Boolean, so code reading these flags must compare strings.
    ''' </summary>
    Protected Sub chkBPGroup1_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup1.Checked = True Then
            Session("BPGroup1") = "1"
            ' Registers script that calls ShowSearchCustomer in the browser once this postback
            ' returns; the session flag is already set by then.
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup1") = "0"
            ' Unchecking restores the default caption and registers no client script.
            chkBPGroup1.Text = "Business Partners Property 1"
        End If
    End Sub
    Protected Sub chkBPGroup2_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup2.Checked = True Then
            Session("BPGroup2") = "1"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup2") = "0"
            chkBPGroup2.Text = "Business Partners Property 2"
        End If
    End Sub
    Protected Sub chkBPGroup3_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup3.Checked = True Then
            Session("BPGroup3") = "1"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup3") = "0"
            chkBPGroup3.Text = "Business Partners Property 3"
        End If
    End Sub
    Protected Sub chkBPGroup4_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup4.Checked = True Then
            Session("BPGroup4") = "1"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup4") = "0"
            chkBPGroup4.Text = "Business Partners Property 4"
        End If
    End Sub
    Protected Sub chkBPGroup5_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup5.Checked = True Then
            Session("BPGroup5") = "1"

            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup5") = "0"
            chkBPGroup5.Text = "Business Partners Property 5"
        End If
    End Sub

    Protected Sub chkBPGroup6_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup6.Checked = True Then
            Session("BPGroup6") = "1"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup6") = "0"
            chkBPGroup6.Text = "Business Partners Property 6"
        End If
    End Sub
    Protected Sub chkBPGroup7_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup7.Checked = True Then
            Session("BPGroup7") = "1"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup7") = "0"
            chkBPGroup7.Text = "Business Partners Property 7"
        End If
    End Sub
    Protected Sub chkBPGroup8_CheckedChanged(sender As Object, e As EventArgs)
        If chkBPGroup8.Checked = True Then
            Session("BPGroup8") = "1"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
        Else
            Session("BPGroup8") = "0"
            chkBPGroup8.Text = "Business Partners Property 8"
        End If
    End Sub
    Protected Sub cboCity_TextChanged(sender As Object, e As EventArgs)
        ' Region/province is repopulated first, then the zip code list.
        PopulateRegionProvince()
        PopulateZipCode()
    End Sub

    Protected Sub cboTaxStatus_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim dtTaxGroupCode As New DataTable
        Dim sqlDS As New BasePage
        Dim strSQL As String = ""
        Dim condition As String = ""
        ' Status "L" keeps only taxed groups (rate > 0); any other value, including an empty
        ' selection, keeps only zero-rate groups.
        If cboTaxStatus.SelectedValue = "L" Then
            condition = " AND rate > 0 "
        Else
            condition = " AND rate = 0"
        End If
        ' For status "L" the query reads: select code from TaxGroup where isactive=1 and
        ' category='O'  AND rate > 0  Order by code.
        strSQL = "select code from TaxGroup where isactive=1 and category='O' " & condition & " Order by code "
        dtTaxGroupCode = sqlDS.GetSQLQuery(strSQL, Session("dbName"))

        ' The list and the name are cleared together so that no name from the previous list stays
        ' beside the new set of codes.
        cboTaxGroupCode.Items.Clear()
        txtTaxGroupName.Text = ""
        ' The placeholder's value is "", which matches no TaxGroup code, so selecting it leaves
        ' the name text box unchanged.
        cboTaxGroupCode.Items.Add(New ListItem("Select Tax Code", "")) 'Default selection
        For Each row In dtTaxGroupCode.Rows
            cboTaxGroupCode.Items.Add(New ListItem(row("code"), row("code")))
        Next

    End Sub
    Protected Sub cboTaxGroupCode_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim dtTaxGroupCode As New DataTable
        Dim sqlDS As New BasePage
        Dim strSQL As String = ""
        ' Single quotes are doubled so that a code containing an apostrophe stays inside the SQL
        ' string literal.
        strSQL = "select name from TaxGroup where isactive=1 and code = '" & Replace(cboTaxGroupCode.SelectedValue, "'", "''") & "' Order by code "
        dtTaxGroupCode = sqlDS.GetSQLQuery(strSQL, Session("dbName"))

        ' If several active rows share the code, the last row's name wins; if no row matches, the
        ' text box keeps its previous value.
        For Each row In dtTaxGroupCode.Rows
            txtTaxGroupName.Text = row("name")
        Next

    End Sub
End Class
