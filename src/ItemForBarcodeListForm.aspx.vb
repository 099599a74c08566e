' Lists active items that have no OSRI row or an OSRI status of zero, narrowed to a run of item
' codes, and exports that run to an Access table for barcode printing. Init checks the session and
' fills the master page header. Every Load re-queries and rebinds the grid, so paging and export
' work on a fresh bound list. The export clears tblBarcode, then reads each rendered grid row back
' by cell position and inserts it. The grid's column layout and the cell indexes used there must
' therefore agree.
Imports System.Data
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Web.Services
Imports System.Math
Imports System.Data.OleDb
Partial Class ItemForBarcodeListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load, so a missing session is redirected before any query runs.
    ''' </summary>
    Private Sub ItemForBarcodeListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("For Barcode Printing Setup")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' An unauthenticated request is sent to the login page before the master page labels are
        ' read or filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

        Dim lbtn As New LinkButton
        ' An empty title shows the account links, and any other title shows only the main menu
        ' link; Init always passes a non-empty title here.
        If mTitle = "" Then
            lbtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lbtn.Visible = False
            lbtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lbtn.Visible = True
            lbtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lbtn.Visible = True
        Else
            lbtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lbtn.Visible = True
            lbtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lbtn.Visible = False
            lbtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lbtn.Visible = False
        End If


    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    ''' <summary>
    ''' The range is kept by a flag while walking rows in itmcode order. It switches on at the row
    ''' matching txtFromItem and off after the row matching txtToItem, both trimmed and
    ''' case-insensitive. With codes A1..A4, the range A2 to A3 gives A2 and A3. From equal to To
    ''' gives one row. A To code that is never reached after the start runs the list to the end.
    ''' </summary>
    Sub PopulateList()
        Dim dtList As DataTable = New DataTable
        Dim strSQL As String = ""
        Dim iSql As New BasePage
        Dim dt As DataTable = New DataTable
        dt.Columns.Add("Itemcode", GetType(String))
        dt.Columns.Add("Stockcode", GetType(String))
        dt.Columns.Add("Itemname", GetType(String))
        dt.Columns.Add("Karat", GetType(String))
        dt.Columns.Add("GoldType", GetType(String))
        dt.Columns.Add("GoldKarat", GetType(String))
        dt.Columns.Add("DiamondCarat", GetType(String))
        dt.Columns.Add("UoM", GetType(String))
        dt.Columns.Add("Weight", GetType(String))
        dt.Columns.Add("SRP", GetType(String))

        Dim isStarted As Boolean = False
        ' MySQL FORMAT returns text with two decimals and thousands separators, so 1234.5 becomes
        ' "1,234.50". Karat joins the gold type description with the karat value.
        strSQL = "select " &
                 "S.itmcode as itemcode, " &
                 "       S.stockCode as stockCode, " &
                 "       S.itmnme as itemName, " &
                 "       format(ifnull(S.weight,0),2) as weight, " &
                 "       ifnull(concat(ifnull(GT.description,''),S.karatofgold),'') as Karat, " &
                 "       ifnull(GT.description,'') as GoldType, " &
                 "       ifnull(S.karatofgold,'') as GoldKarat, " &
                 "       ifnull(S.diamondKarat,'') as DiamondCarat, " &
                 "       UPPER(ifnull(S.UoM,'')) as UoM, " &
                 "       format(ifnull(S.SRP,0),2) as SRP " &
                 "From ITEM S " &
                 "LEFT JOIN GOLDTYPE GT on S.goldType = GT.name " &
                 "LEFT Outer JOIN OSRI O on S.itmcode = O.itemcode " &
                 "Where S.`isActive`=1 and ifnull(O.`status`,0)=0 " &
                 "Order by S.itmcode "
        ' The session's dbName chooses which database is queried.
        dtList = iSql.GetSQLQuery(strSQL, Session("dbName"))

        For Each r In dtList.Rows

            If isStarted = False Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtFromItem.Text)) Then
                    isStarted = True
                End If
            End If

            If isStarted = True Then
                Dim newr As DataRow = dt.NewRow
                newr.Item("Itemcode") = r("itemCode")
                newr.Item("Stockcode") = r("Stockcode")
                newr.Item("Itemname") = r("Itemname")
                newr.Item("Weight") = r("Weight")
                newr.Item("Karat") = r("Karat")
                newr.Item("SRP") = r("SRP")
                newr.Item("GoldType") = r("GoldType")
                newr.Item("GoldKarat") = r("GoldKarat")
                newr.Item("DiamondCarat") = r("DiamondCarat")
                newr.Item("UoM") = r("UoM")

                dt.Rows.Add(newr)
                newr = Nothing
            End If

            ' The end test comes after the copy, so the To item itself is included.
            If isStarted = True Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtToItem.Text)) Then
                    isStarted = False
                End If
            End If
        Next

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub
    ''' <summary>
    ''' Only data rows get the hover highlight, so header and footer rows keep their style.
    ''' </summary>
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    ''' <summary>
    ''' The second cell's text is passed to ItemForm.aspx through Session("code").
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim msg As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = CStr(msg)
        Response.Redirect("ItemForm.aspx")
    End Sub

    ''' <summary>
    ''' Load has already bound page zero, so the list is rebound after the new index is set.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
    Protected Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click

        SavetoMsAccessDB()
    End Sub

    Sub SavetoMsAccessDB()
        'export to MS access DB

        gvList.AllowPaging = False
        ' With paging off, gvList.Rows holds every bound row instead of only the current page. The
        ' rebind reuses the DataSource set during this request's Load.
        gvList.DataBind()

        ' The Access file is at a fixed path on the web server's disk.
        Dim connStr As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=D:\Barcode\Bcode.MDB"
        Dim cnDB As OleDbConnection = New OleDbConnection(connStr)

        Dim dbCommand As OleDbCommand = New OleDbCommand
        dbCommand.CommandType = System.Data.CommandType.Text

        ' All earlier rows are removed first, so the table holds only this export. The connection
        ' is opened and closed around each single command.
        dbCommand.CommandText = "Delete * from tblBarcode "
        dbCommand.Connection = cnDB
        Try
            cnDB.Open()
            dbCommand.ExecuteNonQuery()
        Finally
            cnDB.Close()
        End Try

        For Each gr As GridViewRow In gvList.Rows
            ' Cell indexes follow the grid's column layout, not the DataTable's column order, and
            ' cell 3 is not exported.
            Dim code As String = gr.Cells(1).Text
            Dim stockcode As String = gr.Cells(2).Text


            Dim grams As String = gr.Cells(4).Text
            Dim karat As String = IIf(Trim(gr.Cells(5).Text) = "&nbsp;", "", gr.Cells(5).Text)
            Dim GoldType As String = Trim(IIf(Trim(gr.Cells(6).Text) = "&nbsp;", "", gr.Cells(6).Text))
            Dim GoldKarat As String = Trim(IIf(Trim(gr.Cells(7).Text) = "&nbsp;", "", gr.Cells(7).Text))
            ' The grid renders an empty cell as "&nbsp;"; these text columns map it back to empty.
            Dim DiamondCarat As String = Trim(IIf(Trim(gr.Cells(8).Text) = "&nbsp;", "", gr.Cells(8).Text))
            Dim UoM As String = Trim(IIf(Trim(gr.Cells(9).Text) = "&nbsp;", "", gr.Cells(9).Text))
            Dim price As String = Trim(gr.Cells(10).Text)


            dbCommand.CommandType = System.Data.CommandType.Text
            dbCommand.CommandText = "INSERT INTO tblBarcode ( code,  stockcode,  grams,  karat,  GoldType,  GoldKarat,  DiamondCarat,  UoM,  price ) " &
                                    "VALUES ( ?,  ?,  ?,  ?,  ?,  ?,  ?,  ?,  ? )"
            ' The one command is reused for every row, so the old parameters are cleared. OleDb
            ' binds the "?" markers by the order parameters are added, not by their names.
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@code", code)
            dbCommand.Parameters.AddWithValue("@stockcode", stockcode)
            dbCommand.Parameters.AddWithValue("@grams", grams)
            dbCommand.Parameters.AddWithValue("@karat", Trim(karat))
            dbCommand.Parameters.AddWithValue("@GoldType", Trim(GoldType))
            dbCommand.Parameters.AddWithValue("@GoldKarat", Trim(GoldKarat))
            dbCommand.Parameters.AddWithValue("@DiamondCarat", Trim(DiamondCarat))
            dbCommand.Parameters.AddWithValue("@UoM", Trim(UoM))
            dbCommand.Parameters.AddWithValue("@price", price)
            dbCommand.Connection = cnDB
            Try
                cnDB.Open()
                dbCommand.ExecuteNonQuery()
            Finally
                cnDB.Close()
            End Try

        Next

        ' Paging is restored before the range is reset and the list is rebound. With both range
        ' boxes empty, the list only starts at an item whose trimmed code is empty.
        gvList.AllowPaging = True

        txtFromItem.Text = ""
        txtToItem.Text = ""
        hfFromItemId.Value = ""
        hfToItemId.Value = ""
        PopulateList()

        ShowPopupMessage("Items are now ready to be printed in barcode printer.", "Successfully Exported!")

    End Sub


    ''' <summary>
    ''' Only ValidatePopUp changes the popup's behaviour; every other value is shown like Message.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum


    ''' <summary>
    ''' ValidatePopUp makes btnOk2 the extender's OK control and hides btnOk; every other type does
    ''' the reverse. Only one OK button is ever visible.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        If messageType = PopupMessageType.ValidatePopUp Then
            mpeMessagePopup.OkControlID = "btnOk2"
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            mpeMessagePopup.OkControlID = "btnOk"
            btnOk.Visible = True
            btnOk2.Visible = False
        End If

        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message

        mpeMessagePopup.Show()
    End Sub
End Class
