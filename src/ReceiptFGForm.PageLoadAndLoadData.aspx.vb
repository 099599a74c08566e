' Code-behind for a receipt-from-production page that either starts a new unposted transaction or
' shows a posted one, depending on whether Session("transNo") is empty. That one session value is
' the mode switch shared by LoadData, PopulateItems and btnCancel_Click. Draft lines sit in
' receiptfromproductionl with an empty transno and are scoped to the current branch and user,
' while posted lines are found by their transno alone. PopulateItems binds those lines to the grid
' and compares each line's quantity with its active serial count. Cancel deletes the caller's
' draft lines and serial rows, then returns to the list page.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Web.UI
Imports System.Web.HttpServerUtility

Partial Public Class ReceiptFGForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted MySQL literal. Every session value and
    ''' textbox value concatenated into SQL below goes through it, and Convert.ToString turns
    ''' Nothing into an empty string first.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Formats a numeric string with the composite format held in Session("Q_FormatQty"). Text that
    ''' is not numeric returns an empty string instead of throwing.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim iReturn As String = ""
        If IsNumeric(iValue) Then iReturn = String.Format(Session("Q_FormatQty"), CDbl(iValue))

        Return iReturn
    End Function

    ''' <summary>
    ''' Uses the format string in Session("Q_FormatPrice"), so output precision follows whatever the
    ''' session holds.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim iReturn As String = ""
        If IsNumeric(iValue) Then iReturn = String.Format(Session("Q_FormatPrice"), iValue)

        Return iReturn
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim iReturn As String = ""
        If IsNumeric(iValue) Then iReturn = String.Format(Session("Q_FormatPercent"), iValue)

        Return iReturn
    End Function

    ''' <summary>
    ''' Init fires before Load, so the login check and master-page labels are in place before
    ''' LoadData runs.
    ''' </summary>
    Private Sub ReceiptFGForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Receipt from Production ")
    End Sub

    ''' <summary>
    ''' Data is loaded only on the first request. On postbacks the controls keep their state and
    ''' only the event handlers run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' The draft's lines are matched by empty transNo, branch and user, and its serial rows by
    ''' module RP, the session transaction number and user. Rows belonging to other users or posted
    ''' transactions are left alone.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Dim strSQL As String = ""
        Dim bp As New BasePage

        strSQL = "Delete from receiptfromproductionl " & _
                "Where transNo='' " & _
                "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                "       and addedByuser = '" & SqlText(Session("usercd")) & "'"

        bp.RunSQL(strSQL, Session("dbName"))


        'Delete All Serial in serial trans with this transno
        strSQL = "Delete From serialtrans " & _
                 "Where fromModule='RP' " & _
                 "     and transno='" & SqlText(Session("transNo")) & "' " & _
                 "     and addedByUser = '" & SqlText(Session("usercd")) & "' "

        bp.RunSQL(strSQL, Session("dbName"))


        ' Session is reset before the redirect because Response.Redirect(url) ends the response,
        ' so nothing after it would run.
        InitializeSession()
        Response.Redirect("ReceiptFromProductionListForm.aspx")

    End Sub

    ''' <summary>
    ''' Sends users with no user code in session to the login page. Otherwise it copies user,
    ''' branch, department and the given title into labels that must exist on the master page.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub

    ''' <summary>
    ''' An empty Session("transNo") means a new entry with editable fields, Post and Cancel. A
    ''' non-empty value means a posted record shown read-only with Print and Add New.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Then  'New
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            btnAddItem.Visible = False
            txtProductionOrder.Focus()
            EnableDisableGvList(True)
            lnkSearch.Style("display") = "inline"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else  'Display
            EnableFields(False)
            ' txtTransNo must be filled before ViewData, because ViewData looks up the header by
            ' the textbox value, not by the session.
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
            lnkSearch.Style("display") = "none"
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

        ' Runs in both modes, after the buttons are set, so the grid always reflects the current
        ' mode.
        PopulateItems()

        If Session("transNo") <> "" Then 'Display
            EnableDisableGvList(False)
        Else
            EnableDisableGvList(True)
        End If
    End Sub

    Sub PopulateItems()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        ' Drafts have no transaction number yet, so branch and adding user are what keep one
        ' user's draft separate from another's.
        If Session("transNo") = "" Then
            ' noOfSerial is 0 for items whose manageItemBy is 'None'. For other items it is the
            ' summed qty of active RP serial rows for the same item, line ID, transaction number
            ' and user, and a missing sum becomes 0 through Ifnull.
            strSQL = "select p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.lID, " & _
                "       ifnull(p.transType,'') as transType, " & _
                "       ifnull(p.wrhse,'') as wrhse, " & _
                "       i.manageItemBy, " & _
                "       ifnull(p.unitprice,0) as uprice, " & _
                "       (ifnull(p.unitprice,0) * qty) as totalprice, " & _
                "       (Case i.manageItemBy " & _
                "           When 'None' then 0 " & _
                "           Else Ifnull(( " & _
                "                       Select sum(qty) " & _
                "                        From serialtrans " & _
                "                         where itemcode = p.itemcd " & _
                "                               and isActive = '1' " & _
                "                               and fromModule = 'RP' " & _
                "                               and LID = p.lID " & _
                "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                "                               and addedByUser = '" & SqlText(Trim(Session("usercd"))) & "' " & _
                "                      ),0) " & _
                "       End) as noOfSerial, " & _
                "       p.ocrCode as ocrCode, " & _
                "       p.ocrCode2 as ocrCode2, " & _
                "       p.ocrCode3 as ocrCode3, " & _
                "       p.ocrCode4 as ocrCode4, " & _
                "       p.ocrCode5 as ocrCode5 " & _
                "From receiptfromproductionl p " & _
                "Left Join Item I on p.itemcd = I.itmcode " & _
                "where p.transno='' " & _
                "       and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                "       and p.addedByUser='" & SqlText(Session("usercd")) & "' " & _
                "Order by p.dtAdded desc "
        Else
            ' Same columns as the draft query, but only transno filters the lines, so every line
            ' of the posted transaction appears; the serial subquery still includes the current
            ' user in its filter.
            strSQL = "select p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.lID, " & _
                "       ifnull(p.transType,'') as transType, " & _
                "       ifnull(p.wrhse,'') as wrhse, " & _
                "       i.manageItemBy, " & _
                "       ifnull(p.unitprice,0) as uprice, " & _
                "       (ifnull(p.unitprice,0) * qty) as totalprice, " & _
                "       (Case i.manageItemBy " & _
                "           When 'None' then 0 " & _
                "           Else Ifnull(( " & _
                "                       Select sum(qty) " & _
                "                        From serialtrans " & _
                "                         where itemcode = p.itemcd " & _
                "                               and isActive = '1' " & _
                "                               and fromModule = 'RP' " & _
                "                               and LID = p.lID " & _
                "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "' " & _
                "                               and addedByUser = '" & SqlText(Trim(Session("usercd"))) & "' " & _
                "                      ),0) " & _
                "       End) as noOfSerial, " & _
                "       p.ocrCode as ocrCode, " & _
                "       p.ocrCode2 as ocrCode2, " & _
                "       p.ocrCode3 as ocrCode3, " & _
                "       p.ocrCode4 as ocrCode4, " & _
                "       p.ocrCode5 as ocrCode5 " & _
                "From receiptfromproductionl p " & _
                "Left Join Item I on p.itemcd = I.itmcode " & _
                "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                "Order by p.dtAdded desc "
        End If

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

        If Session("transNo") = "" Then
            ' Column index 9 is the delete action, shown only while drafting. The index depends on
            ' the column order in the page markup.
            gvList.Columns(9).Visible = True 'Delete Action
        Else
            gvList.Columns(9).Visible = False 'Delete Action
        End If

        ' i tracks the grid row paired with each data row, which assumes one grid row per table
        ' row in the same order.
        Dim i As Integer = 0
        For Each dr As Object In dt.Rows
            ' Only serial-managed lines of type COMPLETED, REWORKED or BY-PRODUCT are checked,
            ' comparing case-insensitively. For example, qty 5 with noOfSerial 3 turns the row
            ' light goldenrod yellow, and qty 5 with noOfSerial 5 turns it white; other rows keep
            ' their default color.
            If UCase(dr("manageItemBy")) <> "NONE" And (UCase(dr("transtype")) = "COMPLETED" Or UCase(dr("transtype")) = "REWORKED" Or UCase(dr("transtype")) = "BY-PRODUCT") Then
                If CDbl(dr("qty")) <> CDbl(dr("noOfSerial")) Then
                    gvList.Rows(i).BackColor = Drawing.Color.LightGoldenrodYellow 'Only items with serial, and selected serials <> qty
                Else
                    gvList.Rows(i).BackColor = Drawing.Color.White
                End If
            End If
            i = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Reads the header for the number in txtTransNo and uses only the first row. If no row is
    ''' found, the status and fields stay as they were.
    ''' </summary>
    Sub ViewData()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        strSQL = "select " & _
                "   transno, " & _
                "   brcode, " & _
                "   transDate, " & _
                "   ifnull(p.productNo,'') as productNo, " & _
                "   ifnull(i.itmnme,'') as product, " & _
                "   productionTransNo " & _
                "From receiptfromproductionh p " & _
                "Left Join item i on p.productNo = i.itmcode " & _
                "Where p.transno='" & SqlText(Trim(txtTransNo.Text)) & "'"

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        For Each dr As Object In dt.Rows
            lblStatus.Text = "Posted"
            txtTransDate.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
            ' productNo and product are Ifnull'd to empty strings in the query, but
            ' productionTransNo and transDate are assigned from the row as they come.
            txtProductionOrder.Text = dr("productionTransNo")
            txtProduct.Text = dr("product")
            txtProductCode.Text = dr("productNo")

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' LoadData calls this before filling in the date, number and status of a new transaction.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtProduct.Text = ""
        txtProductionOrder.Text = ""
        txtProductCode.Text = ""
    End Sub

    ''' <summary>
    ''' LoadData passes True when starting a new transaction and False when displaying a posted one.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
    End Sub

End Class
