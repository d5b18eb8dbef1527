Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' Starts the site as its user does (scripts/start-site.sh, after the build) and talks to it over HTTP.
Public Class Site
    Public Const Url As String = "http://127.0.0.1:8080/"
    Public Shared ReadOnly Root As String = FindRoot()
    Public Const Folder As String = "/tmp/lora-suite/site"

    Public Sub New()
        Dim p = Process.Start(New ProcessStartInfo("bash", Path.Combine(Root, "scripts/start-site.sh") & " nobuild") With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    Private Shared Function FindRoot() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "LoRaSensorSuite.sln"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    Public Shared Function NewClient() As HttpClient
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False})
    End Function

    Public Shared Function Field(html As String, name As String) As String
        Dim m = Regex.Match(html, "id=""" & name & """ value=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    ''' <summary>Posts the login form as a browser does; returns the answer (302 on success).</summary>
    Public Shared Function Login(client As HttpClient, password As String, Optional returnUrl As String = Nothing) As HttpResponseMessage
        Dim address = Url & "login.aspx" & If(returnUrl Is Nothing, "", "?ReturnUrl=" & Uri.EscapeDataString(returnUrl))
        Dim form = client.GetStringAsync(address).Result
        Dim values = New Dictionary(Of String, String) From {
            {"__VIEWSTATE", Field(form, "__VIEWSTATE")}, {"__EVENTVALIDATION", Field(form, "__EVENTVALIDATION")},
            {"Login1$UserName", "master"}, {"Login1$Password", password}, {"Login1$LoginButton", "Log In"}}
        Return client.PostAsync(address, New FormUrlEncodedContent(values)).Result
    End Function

    ''' <summary>Posts the page back as a browser does: a button click or an AutoPostBack control's change.</summary>
    Public Shared Function PostBack(client As HttpClient, url As String, html As String, changes As Dictionary(Of String, String), Optional button As String = Nothing, Optional target As String = "") As String
        Dim f = Fields(html, changes)
        If button IsNot Nothing Then f(button) = button
        f("__EVENTTARGET") = target
        f("__EVENTARGUMENT") = ""
        Dim answer = client.PostAsync(url, New FormUrlEncodedContent(f)).Result
        Assert.Equal(HttpStatusCode.OK, answer.StatusCode)
        Return answer.Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function Message(html As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(html, "id=""ErrorDisplay_Label""[^>]*>([^<]*)<").Groups(1).Value)
    End Function

End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
