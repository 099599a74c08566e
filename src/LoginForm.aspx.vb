Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Web.Caching
Imports System.Web.HttpApplicationState
Imports System.Text
Imports System.Web.Mail
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Net.Mail
Imports System.Configuration.ConfigurationManager
Imports System.Drawing.Imaging
Imports System.Web.HttpRuntime
Public Class LoginForm
    Inherits System.Web.UI.Page

    Private bOutputCaptcha As Boolean
    Private changeWord As Boolean = True
    Private myCaptcha As New CaptchaClass
    REM User ID for Application Cache Session Test. (Demontrates drop out values.)
    Public msUserID As String = "201"
    ''' <summary>
    ''' Filled only by ProcessPage with whatever GetSessionCacheItem returns for msUserID, and stays
    ''' empty on any request that does not call it.
    ''' </summary>
    Public msSessionCacheValue As String = ""
    Public macid As String = ""

    ''' <summary>
    ''' The four master page controls are hidden on every request, postbacks included. If the master
    ''' has no control with one of these IDs, FindControl returns Nothing and setting Visible
    ''' throws.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Page.Master.FindControl("divMenu").Visible = False
        Page.Master.FindControl("LogoutLink").Visible = False
        Page.Master.FindControl("accountHref").Visible = False
        Page.Master.FindControl("msghref").Visible = False

        bOutputCaptcha = True
        ' The company list is filled only on the first request. Refilling it on a postback would
        ' run Items.Clear before the click handler and reset the selection, so CmdLogIn_Click
        ' would read the first company instead of the chosen one.
        If Not IsPostBack Then
            changeWord = False
            PopulateCompany()
        End If
    End Sub
    ''' <summary>
    ''' Loads active companies from the QCommon source. Each item shows companyName and carries
    ''' databaseName as its value, which CmdLogIn_Click passes to GetSQLQuery and stores as
    ''' Session("dbName"). With no active company the list is empty and SelectedValue is an empty
    ''' string.
    ''' </summary>
    Sub PopulateCompany()
        Dim myTempDB As New BasePage
        Dim sSQL As String = ""
        Dim myTable As New DataTable
        cboCompany.Items.Clear()

        sSQL = "Select companyName, " & _
            "       databaseName " & _
            "from company " & _
            " where isActive = 1 "
        myTable = myTempDB.GetSQLQuery(sSQL, "QCommon")
        For Each row In myTable.Rows
            cboCompany.Items.Add(New ListItem(row("companyName"), row("databaseName")))
        Next
    End Sub
    ''' <summary>
    ''' Inserts the cache item for msUserID before reading it back, so msSessionCacheValue holds the
    ''' freshly stored value. The Session("Test") string can later show whether session state
    ''' outlived an application restart.
    ''' </summary>
    Sub ProcessPage()
        Session("Test") = "test string to see if session variables still exist after app recycle."
        DirectCast(Context.ApplicationInstance, Global_asax).InsertSessionCacheItem(msUserID)
        msSessionCacheValue = DirectCast(Context.ApplicationInstance, Global_asax).GetSessionCacheItem(msUserID)
    End Sub
    ''' <summary>
    ''' Returns the physical address of the first interface, in enumeration order, whose status is
    ''' Up, as hex digits without separators. This is the address of the server running the page,
    ''' not the browser's. It returns an empty string when no interface is up.
    ''' </summary>
    Private Function GetMAC() As String
        GetMAC = ""
        For Each n As System.Net.NetworkInformation.NetworkInterface In _
        System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            If n.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                GetMAC &= n.GetPhysicalAddress.ToString
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Handles the login button: cleans the typed username and password, looks up the active user
    ''' in the database picked in the company list, compares the stored password, then fills the
    ''' session with the user's fields and the general settings before sending the browser to
    ''' default.aspx.
    ''' </summary>
    Protected Sub CmdLogIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdLogIn.Click
        Dim q As New BasePage

        ' The regex keeps only letters, digits and "$". For example, "jo hn-o'k,1" becomes
        ' "johnok1".
        TxtUsername.Text = System.Text.RegularExpressions.Regex.Replace(TxtUsername.Text, "[^A-Za-z0-9$]", "")
        TxtUsername.Text = Replace(TxtUsername.Text, " ", "")
        TxtUsername.Text = Replace(TxtUsername.Text, "-", "")
        TxtUsername.Text = Replace(TxtUsername.Text, "'", "")
        TxtUsername.Text = Replace(TxtUsername.Text, ",", "")
        ' The password is stripped the same way, and the comparison below uses this stripped text.
        ' A stored password matches only if it is made up of letters, digits and "$".
        TxtPassword.Text = System.Text.RegularExpressions.Regex.Replace(TxtPassword.Text, "[^A-Za-z0-9$]", "")
        TxtPassword.Text = Replace(TxtPassword.Text, " ", "")
        TxtPassword.Text = Replace(TxtPassword.Text, "-", "")
        TxtPassword.Text = Replace(TxtPassword.Text, "'", "")
        TxtPassword.Text = Replace(TxtPassword.Text, ",", "")

        Dim ssql As String = ""
        Dim mytable As New DataTable
        ' The ifnull wrappers give departmentCode, branch and department names and
        ' defaultWarehouse an empty string, the two U_ flags "N" and roleID "1" when the column is
        ' null. usercd, usernm, brcode and admin are read as stored. The pwd column is the
        ' decrypted stored password, returned as text for comparison.
        ssql = "Select u.userID, " &
            "       usercd, " &
            "      u.usernm, " &
            "      u.brcode, " &
            "      ifnull(u.departmentCode,'') as departmentCode, " &
            "      ifnull(u.U_AllowPoFrgn,'N') as U_AllowPoFrgn, " &
            "      ifnull(u.U_FilterWHSE,'N') as U_FilterWHSE, " &
            "      ifnull(u.roleID,'1') as roleID, " &
            "      u.admin, " &
            "      ifnull(b.brnme,'') as brnme, " &
            "      ifnull(u.defaultWarehouse,'') as defaultWarehouse, " &
            "      ifnull(d.departmentname,'') as departmentname, " &
            "      CAST(aes_decrypt(u.pswrd,'YOUR_ENCRYPTION_KEY') AS CHAR) as pwd " &
            "from users u " &
            "Left Join branch b on u.brcode=b.brcode " &
            "Left Join Department D on u.departmentCode=d.departmentCode " &
            "where u.usercd = '" & TxtUsername.Text & "' and u.inActive = 0 "
        ' The query runs against the database chosen in the company list, so the same username is
        ' looked up separately in each company.
        mytable = q.GetSQLQuery(ssql, cboCompany.SelectedValue)

        ' An unknown or inactive user gets the same message as a wrong password.
        If mytable.Rows.Count = 0 Then
            LblNote.Text = "Access denied! Invalid username or password"
        Else
            ' Only the first returned row is examined. A mismatch leaves the loop at once, and a
            ' match ends in the redirect.
            For Each row In mytable.Rows
                If row("pwd") <> TxtPassword.Text Then
                    LblNote.Text = "Access denied! Invalid username or password"
                    Exit For
                Else
                    REM retrieve session variables
                    Session("usercd") = row("usercd")
                    Session("usernm") = row("usernm")
                    Session("brnme") = row("brnme")
                    Session("brcode") = row("brcode")
                    Session("admin") = row("admin")
                    Session("departmentCode") = row("departmentCode")
                    Session("departmentName") = row("departmentName")
                    ' The chosen company's database name is kept so the settings query below runs
                    ' against that same database.
                    Session("dbName") = cboCompany.SelectedValue
                    Session("U_roleID") = row("roleID")
                    Session("U_AllowPoFrgn") = row("U_AllowPoFrgn")
                    Session("U_FilterWHSE") = row("U_FilterWHSE")
                    Session("U_defaultWarehouse") = row("defaultWarehouse")

                    REM Retrieve general settings
                    Dim dtGenSettings As New DataTable
                    ' The query has no filter, so every row of generalsettings is returned.
                    ssql = "Select QFormatQty, " &
                            "       QFormatPrice, " &
                            "       QFormatPercent, " &
                            "       FilterFRGN, " &
                            "       FilterWHSE, " &
                            "       ForcedPickAndPack, " &
                            "       GoodsIssueShowPriceGlaccount, " &
                            "       GRPOShowAddItem, " &
                            "       GRPOShowPrice, " &
                            "       DELShowAddItem, " &
                            "       DELShowPrice, " &
                            "       GRShowPriceGlaccount, " &
                            "       HasSOTagging, " &
                            "       SOAllowZeroDoc, " &
                            "       ReturnAllowSerialWithNoHistory, " &
                            "       PickAndPackSelectAllWrhse, " &
                            "       CustomerCodeAutoIncrement, " &
                            "       GRPORequireUpload, " &
                            "       rolenumfortech, " &
                            "       grpopaidonly, " &
                            "       customSOTagging, " &
                            "       CopyFromSOinARI " &
                            "from generalsettings s "
                    dtGenSettings = q.GetSQLQuery(ssql, Session("dbName"))
                    ' When no settings row exists, fixed defaults are used. The format
                    ' "{0:###,##0.00}" turns 1234.5 into "1,234.50".
                    If dtGenSettings.Rows.Count = 0 Then
                        Session("Q_FormatQty") = "{0:###,##0.00}"
                        Session("Q_FormatPrice") = "{0:###,##0.00}"
                        Session("Q_FormatPercent") = "{0:###,##0.00}"
                        Session("Q_FilterFRGN") = "N"
                        Session("Q_FilterWHSE") = "N"
                        Session("Q_ForcedPickAndPack") = "N"
                        Session("Q_GoodsIssueShowPriceGlaccount") = "Y"
                        Session("Q_GRPOShowAddItem") = "Y"
                        Session("Q_GRPOShowPrice") = "Y"
                        Session("Q_DELShowAddItem") = "N"
                        Session("Q_DELShowPrice") = "N"
                        Session("Q_GRShowPriceGlaccount") = "Y"
                        Session("Q_HasSOTagging") = "N"
                        Session("Q_SOAllowZeroDoc") = "Y"
                        Session("Q_ReturnAllowSerialWithNoHistory") = "Y"
                        Session("Q_PickAndPackSelectAllWrhse") = "Y"
                        Session("Q_CustomerCodeAutoIncrement") = "N"
                        Session("Q_GRPORequireUpload") = "N"
                        Session("Q_RoleNumForTech") = "0"
                        Session("Q_GRPOPaidOnly") = "N"
                        Session("Q_customSOTagging") = "N"
                        Session("Q_CopyFromSOinARI") = "N"
                    Else
                        ' Each row overwrites the same session keys, so with several rows the last
                        ' one's values remain.
                        For Each r As DataRow In dtGenSettings.Rows
                            Session("Q_FormatQty") = r("QFormatQty")
                            Session("Q_FormatPrice") = r("QFormatPrice")
                            Session("Q_FormatPercent") = r("QFormatPercent")
                            Session("Q_FilterFRGN") = r("FilterFRGN")
                            Session("Q_FilterWHSE") = r("FilterWHSE")
                            Session("Q_ForcedPickAndPack") = r("ForcedPickAndPack")
                            Session("Q_GoodsIssueShowPriceGlaccount") = r("GoodsIssueShowPriceGlaccount")
                            Session("Q_GRPOShowAddItem") = r("GRPOShowAddItem")
                            Session("Q_GRPOShowPrice") = r("GRPOShowPrice")
                            Session("Q_DELShowAddItem") = r("DELShowAddItem")
                            Session("Q_DELShowPrice") = r("DELShowPrice")
                            Session("Q_GRShowPriceGlaccount") = r("GRShowPriceGlaccount")
                            Session("Q_HasSOTagging") = r("HasSOTagging")
                            Session("Q_SOAllowZeroDoc") = r("SOAllowZeroDoc")
                            Session("Q_ReturnAllowSerialWithNoHistory") = r("ReturnAllowSerialWithNoHistory")
                            Session("Q_PickAndPackSelectAllWrhse") = r("PickAndPackSelectAllWrhse")
                            Session("Q_CustomerCodeAutoIncrement") = r("CustomerCodeAutoIncrement")
                            Session("Q_GRPORequireUpload") = r("GRPORequireUpload")
                            Session("Q_RoleNumForTech") = r("rolenumfortech")
                            Session("Q_GRPOPaidOnly") = r("grpopaidonly")
                            Session("Q_customSOTagging") = r("customSOTagging")
                            Session("Q_CopyFromSOinARI") = r("CopyFromSOinARI")
                        Next
                    End If

                    ' Response.Redirect with a single argument ends the current response, so every
                    ' session value must be set before this call.
                    Response.Redirect("default.aspx")
                End If
                Exit For
            Next
        End If
    End Sub
End Class
