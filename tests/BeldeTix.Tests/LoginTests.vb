Imports System.Net
Imports Xunit

Public Class LoginTests

    Public Shared ReadOnly Property BaseUrl As String
        Get
            Dim url = Environment.GetEnvironmentVariable("BELDETIX_URL")
            If String.IsNullOrEmpty(url) Then url = "http://127.0.0.1:8080/QPortal/"
            Return If(url.EndsWith("/"), url, url & "/")
        End Get
    End Property

    <Fact>
    Public Sub LoginPageShowsTheLoginForm()
        Dim request = CType(WebRequest.Create(BaseUrl & "LoginForm.aspx"), HttpWebRequest)
        Using response = CType(request.GetResponse(), HttpWebResponse)
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Using reader As New IO.StreamReader(response.GetResponseStream())
                Dim html = reader.ReadToEnd()
                Assert.Contains("<form", html)
                Assert.Contains("TxtUsername", html)
                Assert.Contains("TxtPassword", html)
            End Using
        End Using
    End Sub

End Class
