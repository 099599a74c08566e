Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.Data
Imports System.Web
Imports QCore
Imports VBDBHelper
Imports Newtonsoft.Json
Imports System.Web.UI.WebControls

''' <summary>
''' ScriptService lets client script call these web methods and receive JSON.
''' </summary>
<System.Web.Script.Services.ScriptService()> _
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class WebService1
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns per-day counts of total, closed and non-closed headers for four purchasing document
    ''' tables over today and the six days before. Each row carries its doctype and dte, the number
    ''' of days ago. For example, a row dated two days ago has dte 2.
    ''' </summary>
    <WebMethod()>
    Public Function PreparePurchase(dbname As String) As String
        Dim dt As New DataTable
        Dim basepage As New BasePage
        Dim strsql As String = ""
        ' Each branch groups by date, so within a branch every row has a distinct dte. Across
        ' branches the doctype literal differs, which means UNION's duplicate removal never merges
        ' rows.
        strsql = "SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedPR, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenPR, DATEDIFF(curdate(),transdate) dte, 'PO' doctype FROM `purchaseorderh` " +
        "where transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate) " +
        "UNION SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedPR, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenPR, DATEDIFF(curdate(),transdate) dte, 'PR' doctype FROM `purchaserequesth` " +
        "where transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate) " +
        "UNION SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedPR, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenPR, DATEDIFF(curdate(),transdate) dte, 'PQ' doctype FROM `purchasequotationh` " +
        "where transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate) " +
        "UNION SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedPR, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenPR, DATEDIFF(curdate(),transdate) dte, 'GR' doctype FROM `grpoh` " +
        "where transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate)"

        ' The query runs through BasePage against the database named by the caller.
        dt = basepage.GetSQLQuery(strsql, dbname)
        If dt.Rows.Count > 0 Then
            Return GetJson(dt)
        End If

        ' An empty result returns this literal instead of an empty JSON array, so callers must
        ' test for it before parsing.
        Return "NO RECORDS"

    End Function
    <WebMethod()>
    Public Function PrepareSales(dbname As String) As String
        Dim dt As New DataTable
        Dim basepage As New BasePage
        Dim strsql As String = ""
        ' UNION takes column names from the first SELECT. The last branch's ClosedPR and OpenPR
        ' aliases therefore still appear in the result as ClosedSA and OpenSA.
        strsql = "SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedSA, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenSA, DATEDIFF(curdate(),transdate) dte, 'SQ' doctype FROM `salesquotationh` " +
        "where transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate) " +
        "UNION SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedSA, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenSA, DATEDIFF(curdate(),transdate) dte, 'SO' doctype FROM `salesorderh` " +
        "where transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate) " +
        "UNION SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedSA, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenSA, DATEDIFF(curdate(),transdate) dte, 'DR' doctype FROM `deliveryh` " +
        "where transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate) " +
        "UNION SELECT COUNT(*) Total, COUNT(CASE WHEN `status` = 'Closed' THEN 1 END) AS ClosedPR, COUNT(CASE WHEN `status` <> 'Closed' THEN 1 END) AS OpenPR, DATEDIFF(curdate(),transdate) dte, 'AR' doctype FROM `invoiceh` where invtype='A/R Invoice' " +
        "and transdate between (CURDATE() - INTERVAL 6 DAY) and (CURDATE()) group by DATE(transdate)"

        dt = basepage.GetSQLQuery(strsql, dbname)
        If dt.Rows.Count > 0 Then
            Return GetJson(dt)
        End If

        Return "NO RECORDS"

    End Function
    ''' <summary>
    ''' Each row becomes a dictionary from column name to value, and the whole result serializes as
    ''' a JSON array of objects, such as
    ''' [{"Total":3,"ClosedPR":1,"OpenPR":2,"dte":0,"doctype":"PO"}].
    ''' </summary>
    Function GetJson(dt As DataTable) As String
        Return JsonConvert.SerializeObject(From dr As DataRow In dt.Rows
                                           Select dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr(col)))
    End Function

End Class
