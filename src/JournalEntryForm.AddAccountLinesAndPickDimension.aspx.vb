' Handles the journal entry page's account lines and dimension picker. Ticked rows in the search
' grid are looked up as GL accounts and appended by AddRow to a DataTable kept in ViewState("dt"),
' which is then rebound to gvList. That table must already exist, with columns matching AddRow's
' value order. Picking a row in the dimension grid writes its code into one of five dimension
' boxes on a chosen journal line, then hides the picker.
Imports System.Data
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports QCore
Imports VBDBHelper


Partial Class JournalEntryForm
    Inherits System.Web.UI.Page

#Region " Procedures "

    ''' <summary>
    ''' The value is stored as the first column of each journal line row; only GLAccount leads to a
    ''' lookup in AddItem.
    ''' </summary>
    Enum iType
        GLAccount = 1
        Customer = 2
        Supplier = 3
    End Enum

    ''' <summary>
    ''' Ticked rows are added in grid order, using the code in the second cell, and the search box
    ''' is cleared afterwards.
    ''' </summary>
    Protected Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click
        'Add Items to List
        For Each mRow In gvItemList.Rows
            Dim chk As CheckBox = TryCast(mRow.Cells(0).FindControl("chkRow"), CheckBox)
            ' GridView cell text is HTML encoded, e.g. &amp; has to be turned back into &
            Dim mCode As String = HttpUtility.HtmlDecode(mRow.Cells(1).Text)

            If chk.Checked Then
                AddItem(iType.GLAccount, mCode)
            End If
        Next

        'clear Searched Text
        txtSearchItem.Text = ""
    End Sub

    ''' <summary>
    ''' DataRow values are matched to columns by position, so taxcode goes after Ref3 here even
    ''' though it is the last parameter.
    ''' </summary>
    Public Sub AddRow(ByVal lType As iType, ByVal code As String, ByVal name As String, ByVal CtrlAcct As String, ByVal CurrencyCode As String, ByVal DebitFC As Double, _
                      ByVal CreditFC As Double, ByVal Debit As Double, ByVal Credit As Double, ByVal DebitSC As Double, ByVal CreditSC As Double, _
                      ByVal remarks As String, ByVal Ref1 As String, ByVal Ref2 As String, ByVal Ref3 As String, _
                      ByVal taxAmount As Double, ByVal baseAmount As Double, ByVal ocrCode As String, ByVal ocrCode2 As String, ByVal ocrCode3 As String, ByVal ocrCode4 As String, ByVal ocrCode5 As String, _
                      ByVal taxcode As String)

        If Debit = 0 Then
            Dim xdt As DataTable
            ' ViewState must already hold the lines table; it is written back so the new row
            ' survives the postback.
            xdt = ViewState("dt")
            xdt.Rows.Add(lType, code, name, CtrlAcct, CurrencyCode, DebitFC, CreditFC, Debit, Credit, DebitSC, CreditSC, remarks, Ref1, Ref2, Ref3, taxcode, taxAmount, baseAmount, ocrCode, ocrCode2, ocrCode3, ocrCode4, ocrCode5)
            ViewState("dt") = xdt
            gvList.DataSource = xdt
        Else
            Dim xdt As DataTable
            xdt = ViewState("dt")
            xdt.Rows.Add(lType, code, name, CtrlAcct, CurrencyCode, DebitFC, CreditFC, Debit, Credit, DebitSC, CreditSC, remarks, Ref1, Ref2, Ref3, taxcode, taxAmount, baseAmount, ocrCode, ocrCode2, ocrCode3, ocrCode4, ocrCode5)
            ViewState("dt") = xdt
            gvList.DataSource = xdt
        End If

        ' postviewstate is set only when it is still Nothing, so later adds do not replace it.
        If postviewstate Is Nothing Then
            postviewstate = ViewState("dt")
        End If

        ' The whole list is rebound after each added line.
        gvList.DataBind()

    End Sub

    Public Sub AddItem(ByVal mType As iType, ByVal mCode As String)
        'Add Item to List
        Dim str As String = ""
        Dim dbClass As New BasePage
        Dim newTable As New Data.DataTable

        ' StoreGridData runs once per ticked item, before that item's row is added.
        StoreGridData()
        Select Case mType
            Case iType.GLAccount
                ' The code is trimmed and each single quote is doubled, so A'1 becomes A''1 inside
                ' the SQL literal.
                str = "Select AcctCode, " & _
                "       Acctname From oact where AcctCode = '" & Replace(Trim$(mCode), "'", "''") & "' "

                newTable = dbClass.GetSQLQuery(str, Session("dbName"))
                ' Only the first matching account is used, and no line is added if none matches;
                ' the new line takes the account code as control account, zero amounts, blank
                ' dimensions and the page's current remark and reference texts.
                For Each mRow In newTable.Rows
                    Call AddRow(mType, mRow("AcctCode"), mRow("Acctname"), mRow("AcctCode"), "", 0, 0, 0, 0, 0, 0, _
                                txtRemarks.Text, txtRef1.Text, txtRef2.Text, txtRef3.Text, 0, 0, "", "", "", "", "", "")
                    Exit For
                Next
            Case iType.Customer
            Case iType.Supplier
        End Select

    End Sub

    ''' <summary>
    ''' Cell 0 of the picked row holds the dimension code; hidden labels hold the dimension number
    ''' and the gvList row the picker was opened for.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim index As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim indexcoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblgvrow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' The label text becomes a row index, so "2" selects the third journal line.
        Dim gvjel_row As GridViewRow = gvList.Rows(lblgvrow.Text)
        Dim txtocrcode As TextBox = TryCast(gvjel_row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtocrcode2 As TextBox = TryCast(gvjel_row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtocrcode3 As TextBox = TryCast(gvjel_row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtocrcode4 As TextBox = TryCast(gvjel_row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtocrcode5 As TextBox = TryCast(gvjel_row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' A dimension number of 3 writes the code into txtOcrCode3; a value outside 1 to 5 changes
        ' no box.
        Select Case indexcoded.Text
            Case 1 'GL 1
                txtocrcode.Text = index
            Case 2 'GL 2
                txtocrcode2.Text = index
            Case 3 'GL 3
                txtocrcode3.Text = index
            Case 4 'GL 4
                txtocrcode4.Text = index
            Case 5 'GL 5
                txtocrcode5.Text = index
        End Select


        ' The picker grid is emptied and hidden on the server, and HideSearchDimension closes it
        ' in the browser.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    Public Sub GetPrintLayout()

    End Sub

#End Region

#Region " Functions "

#End Region

End Class
