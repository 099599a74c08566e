' Configures the journal entry grid's dimension columns and fills the grid with the saved lines of
' one transaction. ShowAndHideDimension reads the dimension table. For each header cell labelled
' Dimension 1 to 5, it either renames the cell to that dimension's description or hides the
' matching grid column. PopulateItems loads the JEL lines of the transaction shown in lblTransID
' and hands each one to AddRow. It also accumulates debit and credit totals and writes them into
' gvList's footer when a transaction number is in session. OnSorting routes grid sort events into
' PopulateItems, and the sort direction is kept in view state across postbacks.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient

Partial Public Class JournalEntryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Expects gvRow to hold cells whose Text is still the placeholder Dimension 1 to 5. A cell's
    ''' position in gvRow.Cells is used as the index into gv.Columns, so the two must line up one to
    ''' one.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As New DataTable
        Dim Base As New BasePage
        Dim s As String = ""
        ' These start empty, so a dimension with no row in the table counts as inactive and its
        ' column is hidden.
        Dim Dim1 As String = ""
        Dim Dim2 As String = ""
        Dim Dim3 As String = ""
        Dim Dim4 As String = ""
        Dim Dim5 As String = ""
        Dim Dim1Header As String = ""
        Dim Dim2Header As String = ""
        Dim Dim3Header As String = ""
        Dim Dim4Header As String = ""
        Dim Dim5Header As String = ""

        s = "Select dimName, " & _
            "      ifnull(dimActive,0) as dimActive, " & _
            "      ifnull(DimDesc,'') as DimDesc " & _
            "From dimension Order by dimcode "
        dt = (Base.GetSQLQuery(s, Session("dbName")))

        ' dimActive comes back as 0 when null, and is compared as a string below. Only a stored 1
        ' makes a dimension visible.
        For Each Arows As Object In dt.Rows
            ' Rows whose dimName matches none of the five labels are ignored. If a name appears
            ' twice, the later row in dimcode order overwrites the earlier one.
            Select Case Arows("dimName")
                Case "Dimension 1"
                    Dim1 = Arows("dimActive")
                    Dim1Header = Arows("DimDesc")
                Case "Dimension 2"
                    Dim2 = Arows("dimActive")
                    Dim2Header = Arows("DimDesc")
                Case "Dimension 3"
                    Dim3 = Arows("dimActive")
                    Dim3Header = Arows("DimDesc")
                Case "Dimension 4"
                    Dim4 = Arows("dimActive")
                    Dim4Header = Arows("DimDesc")
                Case "Dimension 5"
                    Dim5 = Arows("dimActive")
                    Dim5Header = Arows("DimDesc")
            End Select
        Next

        ' ctr advances for every cell, matched or not, so it stays equal to the column index of
        ' the current cell.
        Dim ctr As Integer = 0
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                Case "Dimension 1"
                    ' For an active dimension the placeholder header text is replaced by its
                    ' description. For example, a DimDesc of Department shows in place of
                    ' Dimension 1.
                    If Dim1 = "1" Then
                        cell.Text = Dim1Header
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 2"
                    If Dim2 = "1" Then
                        cell.Text = Dim2Header
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 3"
                    If Dim3 = "1" Then
                        cell.Text = Dim3Header
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 4"
                    If Dim4 = "1" Then
                        cell.Text = Dim4Header
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 5"
                    If Dim5 = "1" Then
                        cell.Text = Dim5Header
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
            End Select
            ctr += 1
        Next
    End Sub

    ''' <summary>
    ''' Falls back to ASC when view state holds nothing, so the first read on a fresh page gives
    ''' ascending.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' Passes the clicked column's sort expression to PopulateItems, which rebuilds the rows from
    ''' the database.
    ''' </summary>
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateItems(e.SortExpression)
    End Sub

    ''' <summary>
    ''' sortExpression may be omitted; the query below orders lines by LineID.
    ''' </summary>
    Public Sub PopulateItems(Optional sortExpression As String = Nothing)
        Dim dt As New DataTable()
        Dim Base As New BasePage()
        Dim strSQL As String = ""

        ' The account name depends on lType. Type 2 looks up the customer, type 3 the vendor, and
        ' any other value the OACT account, with no match giving an empty string. The transaction
        ' id is trimmed and escaped with MySqlHelper.EscapeString before it is embedded in the
        ' literal.
        strSQL = "select p.transID, " & _
                 "       p.LineID, " & _
                 "       p.Account, " & _
                 "       p.lType, " & _
                 "       ifnull((Case p.lType" & _
                 "           when '2' then (SeLect customername From Customer where code = p.account)" & _
                 "           when '3' then (SeLect vendorname From Vendor where code = p.account) " & _
                 "           Else (SeLect AcctName From OACT where acctcode = p.account)" & _
                 "        End),'') as accountName ," & _
                 "       ifnull(p.Debit,0) as Debit," & _
                 "       ifnull(p.Credit,0) as Credit," & _
                 "       ifnull(p.SYSCred,0) as SYSCred," & _
                 "       ifnull(p.SYSDeb,0) as SYSDeb," & _
                 "       ifnull(p.FCDebit,0) as FCDebit," & _
                 "       ifnull(p.FCCredit,0) as FCCredit," & _
                 "       ifnull(p.FCCurrency,'') as FCCurrency," & _
                 "       p.DueDate," & _
                 "       ifnull(p.SourceID,0) as SourceID," & _
                 "       ifnull(p.SourceLine,0) as SourceLine," & _
                 "       ifnull(p.ContraAct,'') as ContraAct," & _
                 "       ifnull(p.LineMemo,'') as LineMemo," & _
                 "       ifnull(linememo,'') as linememo," & _
                 "       ifnull(Ref1,'') as Ref1," & _
                 "       ifnull(Ref2,'') as Ref2," & _
                 "       ifnull(Ref3,'') as Ref3," & _
                 "       ifnull(remarks,'') as remarks," & _
                 "       ifnull(vatAmount,0) as vatAmount," & _
                 "       ifnull(vatCode,'') as vatCode," & _
                 "       ifnull(basetAmount,0) as basetAmount," & _
                 "       ifnull(balDueCre,0) as balDueCre," & _
                 "       ifnull(balDueDeb,0) as balDueDeb," & _
                 "       ifnull(balDueFCCre,0) as balDueFCCre," & _
                 "       ifnull(balDueFCDeb,0) as balDueFCDeb," & _
                 "       ifnull(balDueSCCre,0) as balDueSCCre," & _
                 "       ifnull(balDueSCDeb,0) as balDueSCDeb," & _
                 "       ifnull(ocrcode,'') as ocrcode," & _
                 "       ifnull(ocrcode2,'') as ocrcode2," & _
                 "       ifnull(ocrcode3,'') as ocrcode3," & _
                 "       ifnull(ocrcode4,'') as ocrcode4," & _
                 "       ifnull(ocrcode5,'') as ocrcode5 " & _
                 "From JEL p where p.transID='" & MySqlHelper.EscapeString(Trim(lblTransID.Text)) & "' Order by p.LineID "

        dt = (Base.GetSQLQuery(strSQL, Session("dbName")))
        Dim TotalDeb, TotalCred As String
        Dim SysDeb, SysCred As Double
        ' Each row is passed to AddRow, which receives the account code in two argument positions,
        ' and then feeds the running totals.
        For Each Arows As Object In dt.Rows
            AddRow(Arows("lType"), Arows("Account"), Arows("accountName"), Arows("Account"), Arows("FCCurrency"), Arows("FCDebit"), Arows("FCCredit"), Arows("Debit"), Arows("Credit"), Arows("SYSDeb"), Arows("SYSCred"), Arows("remarks"), Arows("ref1"), Arows("ref2"), Arows("ref3"), Arows("vatAmount"), Arows("basetAmount"), Arows("ocrcode"), Arows("ocrcode2"), Arows("ocrcode3"), Arows("ocrcode4"), Arows("ocrcode5"), Arows("vatCode"))
            ' While the running total is zero, it is set to the row's amount rather than added to.
            ' Once positive, each sum is passed through DispayForAccount and parsed back with
            ' CDbl. For example, credits 0, 150 and 25.5 give 0, then 150, then 175.5 before
            ' formatting.
            If SysCred > 0 Then
                SysCred = CDbl(DispayForAccount(SysCred + CDbl(Arows("Credit"))))
            Else
                SysCred = Arows("Credit")
            End If
            If SysDeb > 0 Then
                SysDeb = CDbl(DispayForAccount(SysDeb + CDbl(Arows("Debit"))))
            Else
                SysDeb = Arows("Debit")
            End If
        Next

        ' Footer totals are written only when Session transNo is non-empty; otherwise the footer
        ' keeps whatever it already held.
        If Session("transNo") <> "" Then
            TotalDeb = DispayForAccount(SysDeb)
            TotalCred = DispayForAccount(SysCred)
            ' The smaller side gets a second line holding the difference, so both columns show the
            ' balancing figure. For example, debits 500 and credits 450 leave the debit cell at
            ' 500 and put 450 with 50 beneath it in the credit cell.
            If SysDeb > SysCred Then
                TotalCred = TotalCred & "<br/>" & DispayForAccount(SysDeb - SysCred)
            ElseIf SysDeb < SysCred Then
                TotalDeb = TotalDeb & "<br/>" & DispayForAccount(SysCred - SysDeb)
            End If

            ' Requires gvList to have a footer row that contains Literal controls with the IDs
            ' litTotalDebit and litTotalCredit, found through FindControl.
            Dim footer As GridViewRow = gvList.FooterRow
            Dim litTotalDebit As Literal = DirectCast(footer.FindControl("litTotalDebit"), Literal)
            Dim litTotalCredit As Literal = DirectCast(footer.FindControl("litTotalCredit"), Literal)

            litTotalCredit.Text = TotalCred
            litTotalDebit.Text = TotalDeb
        End If
    End Sub

End Class
