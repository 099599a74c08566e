Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports VBDBHelper

Public Class Utilities
    Public Property dbname As String
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function
    ''' <summary>
    ''' Builds a number of the form pre-brcode-NNNNNN, one above the highest six-digit suffix
    ''' already stored for the branch. It steps upward until a candidate is free in tblName. When
    ''' not posting, the candidate must also be unreserved in refTransNo, or reserved by the same
    ''' user. Any other reservation sends the loop on to the next number.
    ''' </summary>
    Public Function GenerateNumber(pre As String, brcode As String, tblName As String, dbname As String, user As String, isposting As Boolean) As String
        Dim transNo As String

        Dim maxCode As Integer

        Dim strQuery As String = "select * from " + tblName + " where transno = @c and brcode = @b order by id desc"

        Dim strGetLastTransNo1 As String = ""

        Dim dbHelper As New MySqlHelper(New QCore.QCommon().MySQLConnectionString(dbname))

        Dim params(2) As MySql.Data.MySqlClient.MySqlParameter

        Dim i As Integer = 1

        Dim cnt As Integer

        Dim WithRecord As Boolean = False
        ' The last six characters of each transNo are cast to a number and the maximum is taken.
        ' ifnull gives 0 when the branch has no rows. For example, a highest suffix of 000041
        ' yields 41, so the first candidate ends in 000042.
        strGetLastTransNo1 = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM " + tblName + " where brcode='" + SqlText(brcode) + "'"

        maxCode = dbHelper.SelectFirstRow(strGetLastTransNo1).Item("MaxTrans")

        Do
            transNo = pre + "-" + brcode + "-" + (maxCode + i).ToString.PadLeft(6, "0")
            params(0) = New MySql.Data.MySqlClient.MySqlParameter("@c", transNo)
            params(1) = New MySql.Data.MySqlClient.MySqlParameter("@b", brcode)
            ' The counter is bumped before the lookup, so a taken candidate makes the next pass
            ' try the following number.
            i = i + 1
            ' A result of 0 is taken to mean that no row in tblName holds this number for the
            ' branch.
            cnt = dbHelper.GetSingleValue(strQuery, params)

            If cnt = 0 Then

                If isposting = False Then

                    strGetLastTransNo1 = "select * from refTransNo where lastTransNo='" + SqlText(transNo) + "' and doctype='" + SqlText(pre) + "'"

                    ' Nobody holds this number yet, so it is reserved for this user and accepted.
                    If dbHelper.GetSingleValue(strGetLastTransNo1) = 0 Then

                        dbHelper.Execute("insert into refTransNo (doctype, lastTransNo, user) values ('" + SqlText(pre) + "','" + SqlText(transNo) + "','" + SqlText(user) + "')")

                        WithRecord = True

                    Else

                        ' The number is already reserved. It is accepted only if the reservation
                        ' belongs to this same user. In that case the row is deleted and
                        ' reinserted to refresh it.
                        strGetLastTransNo1 = "select * from refTransNo where lastTransNo='" + SqlText(transNo) + "' and doctype='" + SqlText(pre) + "' and user='" + SqlText(user) + "'"

                        If dbHelper.GetSingleValue(strGetLastTransNo1) > 0 Then
                            dbHelper.Execute("delete from refTransNo where doctype='" + SqlText(pre) + "' and lastTransNo='" + SqlText(transNo) + "' and user='" + SqlText(user) + "'")
                            dbHelper.Execute("insert into refTransNo (doctype, lastTransNo, user) values ('" + SqlText(pre) + "','" + SqlText(transNo) + "','" + SqlText(user) + "')")

                            WithRecord = True
                        End If

                    End If
                Else
                    ' When posting, the first number free in tblName is accepted without touching
                    ' refTransNo.
                    WithRecord = True
                End If

            End If

        Loop Until WithRecord

        Return transNo
    End Function
    ''' <summary>
    ''' Picks a random six-digit suffix from 000001 to 999999, since the upper bound of Next is
    ''' exclusive. It retries until the lookup returns Nothing, meaning no row has that code. The
    ''' connection comes from the dbname property, which must be set before calling.
    ''' </summary>
    Public Function GenerateBPNumber(pre As String, brcode As String, tblName As String) As String
        Dim transNo As String

        Dim strQuery As String = "select * from " + tblName + " where code = @c"

        Dim dbHelper As New MySqlHelper(New QCore.QCommon().MySQLConnectionString(dbname))

        Dim params(1) As MySql.Data.MySqlClient.MySqlParameter

        Dim rand As New Random()

        Dim rndnum As Integer


        Dim strnum As String
        Do
            rndnum = rand.Next(1, 1000000)
            ' Zero-pads to six digits, so 42 becomes 000042.
            strnum = rndnum.ToString("000000")
            transNo = pre + "-" + brcode + "-" + strnum
            params(0) = New MySql.Data.MySqlClient.MySqlParameter("@c", transNo)

        Loop While Not (dbHelper.GetSingleValue(strQuery, params) Is Nothing)

        Return transNo

    End Function
    ''' <summary>
    ''' Sends the grid's rendered HTML as a download with an Excel content type. The grid is
    ''' rendered into a buffer first, then the title heading and style block are written ahead of
    ''' it. Response.End stops further processing of the request.
    ''' </summary>
    Public Function ExportToExcel(gv As System.Web.UI.WebControls.GridView, filename As String, title As String)

        Try
            HttpContext.Current.Response.Clear()
            HttpContext.Current.Response.Buffer = True
            HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename=" + filename)
            ' An empty Charset keeps a charset suffix off the Content-Type header.
            HttpContext.Current.Response.Charset = ""
            HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
            Using sw As New StringWriter()
                Dim hw As New HtmlTextWriter(sw)

                gv.RenderControl(hw)
                Dim style As String = "<style> .textmode { font-size: 8px } </style>"
                HttpContext.Current.Response.Write("<h2>" + title + "</h2>")
                HttpContext.Current.Response.Write(style)
                HttpContext.Current.Response.Output.Write(sw.ToString())
                HttpContext.Current.Response.Flush()
                HttpContext.Current.Response.[End]()
            End Using
            Return "SUCCESS"
        Catch ex As Exception
            Throw ex
        End Try


    End Function

End Class
