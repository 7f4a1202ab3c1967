Imports System.Net
Imports System.Net.Http

''' <summary>
''' One visitor of the site that run.sh test starts on loopback, with its own cookies. Pages come back decoded.
''' </summary>
Public Class Browser
    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://127.0.0.1:8117/")}

    Public Function GetPage(path As String) As String
        Return Read(_client.GetAsync(path).Result)
    End Function

    ''' <summary>Posts a form given as url-encoded name=value pairs joined by &amp;.</summary>
    Public Function Post(path As String, form As String) As String
        Return Read(_client.PostAsync(path, New StringContent(form, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result)
    End Function

    Private Shared Function Read(response As HttpResponseMessage) As String
        Return WebUtility.HtmlDecode(response.Content.ReadAsStringAsync().Result)
    End Function
End Class
