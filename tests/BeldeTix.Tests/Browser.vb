Imports System.Collections.Generic
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

' The tests share one site and one database: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A user's browser over HTTP: keeps the session cookie, reads the form of the page it shows and posts
''' it back as the page's own buttons do. Fields are named by their control ID (TxtUsername) or by
''' their full name (ctl00$MainContent$TxtUsername).
''' </summary>
Public Class Browser
    Public Shared ReadOnly Property BaseUrl As String
        Get
            Dim url = Environment.GetEnvironmentVariable("BELDETIX_URL")
            If String.IsNullOrEmpty(url) Then url = "http://127.0.0.1:8080/QPortal/"
            Return If(url.EndsWith("/"), url, url & "/")
        End Get
    End Property

    Public ReadOnly Cookies As New CookieContainer
    Public Property Html As String = ""
    Public Property Url As String = ""
    Public Property Status As HttpStatusCode

    Public Function [Get](path As String) As String
        Return Send(Resolve(path), Nothing)
    End Function

    ''' <summary>Posts the current page's form back, as a click on <paramref name="button"/> (a submit
    ''' button) or, when it is not a button of the form, as a __doPostBack of that control.</summary>
    Public Function Click(button As String, Optional fields As IDictionary(Of String, String) = Nothing) As String
        Dim form = FormFields()
        If fields IsNot Nothing Then
            For Each kv In fields
                form(FieldName(kv.Key)) = kv.Value
            Next
        End If
        Dim name = FieldName(button)
        If Regex.IsMatch(Html, "<input[^>]*type=""(submit|image)""[^>]*name=""" & Regex.Escape(name) & """", RegexOptions.IgnoreCase) OrElse
           Regex.IsMatch(Html, "<input[^>]*name=""" & Regex.Escape(name) & """[^>]*type=""(submit|image)""", RegexOptions.IgnoreCase) Then
            form(name) = ButtonValue(name)
        Else
            form("__EVENTTARGET") = name
            form("__EVENTARGUMENT") = ""
        End If
        Return PostForm(form)
    End Function

    ''' <summary>A __doPostBack(target, argument), as grid rows and links do.</summary>
    Public Function PostBack(target As String, argument As String, Optional fields As IDictionary(Of String, String) = Nothing) As String
        Dim form = FormFields()
        If fields IsNot Nothing Then
            For Each kv In fields
                form(FieldName(kv.Key)) = kv.Value
            Next
        End If
        form("__EVENTTARGET") = FieldName(target)
        form("__EVENTARGUMENT") = argument
        Return PostForm(form)
    End Function

    ''' <summary>Logs in through LoginForm.aspx; returns the page it lands on.</summary>
    Public Function Login(user As String, password As String) As String
        [Get]("LoginForm.aspx")
        Return Click("CmdLogIn", New Dictionary(Of String, String) From {{"TxtUsername", user}, {"TxtPassword", password}})
    End Function

    ''' <summary>Calls a web method with a JSON body, as the pages' script does; returns the JSON answer.</summary>
    Public Function Json(path As String, body As String) As String
        Return Send(Resolve(path), Encoding.UTF8.GetBytes(body), "application/json; charset=utf-8")
    End Function

    Private Function PostForm(form As Dictionary(Of String, String)) As String
        Dim m = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase)
        Dim target = If(m.Success, New Uri(New Uri(Url), WebUtility.HtmlDecode(m.Groups(1).Value)).ToString(), Url)
        Dim sb As New StringBuilder
        For Each kv In form
            If sb.Length > 0 Then sb.Append("&")
            sb.Append(WebUtility.UrlEncode(kv.Key)).Append("=").Append(WebUtility.UrlEncode(If(kv.Value, "")))
        Next
        Return Send(target, Encoding.UTF8.GetBytes(sb.ToString()), "application/x-www-form-urlencoded")
    End Function

    Private Function Send(target As String, body As Byte(), Optional contentType As String = Nothing) As String
        Dim request = CType(WebRequest.Create(target), HttpWebRequest)
        request.CookieContainer = cookies
        request.AllowAutoRedirect = True
        request.Timeout = 300000
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = contentType
            Using s = request.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Status = response.StatusCode
            Url = response.ResponseUri.ToString()
            Using reader As New IO.StreamReader(response.GetResponseStream())
                Dim text = reader.ReadToEnd()
                If contentType Is Nothing OrElse contentType.StartsWith("application/x-www") Then Html = text
                Return text
            End Using
        End Using
    End Function

    Private Function Resolve(path As String) As String
        If path.StartsWith("http") Then Return path
        Return BaseUrl & path.TrimStart("/"c)
    End Function

    ''' <summary>The full name of a form field whose control ID is <paramref name="id"/>.</summary>
    Public Function FieldName(id As String) As String
        If id.Contains("$") OrElse id.StartsWith("__") Then Return id
        Dim m = Regex.Match(Html, "name=""([^""]*\$" & Regex.Escape(id) & ")""")
        If m.Success Then Return m.Groups(1).Value
        m = Regex.Match(Html, "name=""(" & Regex.Escape(id) & ")""")
        If m.Success Then Return id
        ' a control reached through __doPostBack only (LinkButton): its UniqueID is in the script call
        m = Regex.Match(Html, "__doPostBack\(&#39;([^&]*\$" & Regex.Escape(id) & ")&#39;|__doPostBack\('([^']*\$" & Regex.Escape(id) & ")'")
        If m.Success Then Return If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
        Return id
    End Function

    Private Function ButtonValue(name As String) As String
        Dim m = Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(name) & """[^>]*>", RegexOptions.IgnoreCase)
        Dim v = Regex.Match(m.Value, "value=""([^""]*)""")
        Return If(v.Success, WebUtility.HtmlDecode(v.Groups(1).Value), "")
    End Function

    ''' <summary>The fields a browser would post for the page's form: inputs, checked boxes, selects, text areas.</summary>
    Public Function FormFields() As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim tag = m.Value
            Dim name = Attr(tag, "name")
            If name Is Nothing Then Continue For
            Dim type = If(Attr(tag, "type"), "text").ToLower()
            If type = "submit" OrElse type = "image" OrElse type = "button" OrElse type = "file" Then Continue For
            If (type = "checkbox" OrElse type = "radio") Then
                If Regex.IsMatch(tag, "\bchecked\b", RegexOptions.IgnoreCase) Then form(name) = If(Attr(tag, "value"), "on")
                Continue For
            End If
            form(name) = If(Attr(tag, "value"), "")
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Groups(1).Value, "name")
            If name Is Nothing Then Continue For
            Dim sel = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            If Not sel.Success Then sel = Regex.Match(m.Groups(2).Value, "<option[^>]*>", RegexOptions.IgnoreCase)
            If sel.Success Then form(name) = If(Attr(sel.Value, "value"), "")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Groups(1).Value, "name")
            If name IsNot Nothing Then form(name) = WebUtility.HtmlDecode(m.Groups(2).Value).TrimStart(ControlChars.Cr, ControlChars.Lf)
        Next
        Return form
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The text of the element with the given control ID (a label or a text box's value).</summary>
    Public Function Text(id As String) As String
        Dim m = Regex.Match(Html, "<(\w+)[^>]*id=""([^""]*_)?" & Regex.Escape(id) & """[^>]*>", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        If m.Groups(1).Value.ToLower() = "input" Then Return If(Attr(m.Value, "value"), "")
        Dim rest = Html.Substring(m.Index + m.Length)
        Dim e = rest.IndexOf("</" & m.Groups(1).Value, StringComparison.OrdinalIgnoreCase)
        Return WebUtility.HtmlDecode(Regex.Replace(If(e >= 0, rest.Substring(0, e), rest), "<[^>]*>", "")).Trim()
    End Function
End Class

''' <summary>What every test writes: the fields a user fills, the list rows it opens, and codes no other run has used.</summary>
Public Module Fixtures
    ''' <summary>Form fields from pairs of control ID and value.</summary>
    Public Function Fields(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>Opens the row of the list page's grid that shows <paramref name="key"/>, as its Open link does.</summary>
    Public Sub OpenRow(b As Browser, key As String)
        Dim page = 1
        Do
            For Each row As Match In Regex.Matches(b.Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
                Dim sel = Regex.Match(row.Value, "Select\$(\d+)")
                If sel.Success AndAlso row.Value.Contains(">" & key & "<") Then
                    b.PostBack("gvList", "Select$" & sel.Groups(1).Value)
                    Return
                End If
            Next
            page += 1
            If Not b.Html.Contains("Page$" & page & "&#39;") AndAlso Not b.Html.Contains("Page$" & page & "'") Then Exit Do
            b.PostBack("gvList", "Page$" & page)
        Loop
        Throw New Xunit.Sdk.XunitException("no row " & key & " in the list")
    End Sub

    ''' <summary>The list page searched for <paramref name="key"/> and the row that shows it opened.</summary>
    Public Sub Find(b As Browser, listPage As String, key As String)
        b.Get(listPage)
        b.Click("btnSearch", Fields("txtSearch", key))
        OpenRow(b, key)
    End Sub

    ''' <summary>A code of the prefix and 8 random characters.</summary>
    Public Function Code(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
    End Function
End Module
