' Sets up per-request page state: a user-access object and two table-name strings, each created
' fresh with every page instance, plus an empty constructor.
Option Strict On
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports CrystalDecisions.ReportSource
Imports VB = Microsoft.VisualBasic
Imports Newtonsoft.Json

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    Dim QUserAccess As New QCore.QAccess.UserAccess
    Dim g_TableName As String = "arcreditmemoh"
    Dim g_TableNameLine As String = "arcreditmemol"

    ''' <summary>
    ''' Field initializers above run before this empty body executes.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
