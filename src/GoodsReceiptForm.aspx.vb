' Page-level state for the goods receipt web form: a data table, the user's access level with a
' UserAccess helper, and the names of its main and line database tables.
Imports System.Web.UI
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web
Imports QCore.Web
Imports QCore
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports AjaxControlToolkit
Imports System.Web.HttpServerUtility
Imports System.Web.HttpContext
Imports System.Web.Services
Imports VBDBHelper
Imports System.Data.SqlClient
Imports QCore.QAccess
Imports QCore.QDateTime
Imports QCore.QGridView
Imports QCore.QLogging
Imports QCore.QMath
Imports QCore.QTextBox
Imports System.Globalization.CultureInfo
Imports QCore.QDropDownList

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ASP.NET builds a new page object per request, so this table is empty again on every postback
    ''' unless it is refilled.
    ''' </summary>
    Private mDtTable As DataTable

    Private mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess()
    ''' <summary>
    ''' These are instance fields, not constants, so each page object starts with these two table
    ''' names.
    ''' </summary>
    Private g_TableName As String = "greceipth"
    Private g_TableNameLine As String = "greceiptl"

End Class
