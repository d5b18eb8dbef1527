Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' Starts the site as its user does (scripts/start-site.sh) and drives 004's pages over HTTP as a
' browser does: logged in as master, full postbacks with the page's own hidden fields.
Public Class Site004
    Public Const Url As String = "http://127.0.0.1:8080/"
    Public Const Folder As String = "/tmp/lora-suite/site"
    Public ReadOnly Client As HttpClient

    Public Sub New()
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "LoRaSensorSuite.sln"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Dim p = Process.Start(New ProcessStartInfo("bash", Path.Combine(d, "scripts/start-site.sh") & " nobuild") With {.UseShellExecute = False})
        p.WaitForExit()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
        Client.DefaultRequestHeaders.Add("Accept-Language", "en-US")
        PostBack("login.aspx", New Dictionary(Of String, String) From {{"Login1$UserName", "master"}, {"Login1$Password", "Talvitra1"}}, "Login1$LoginButton")
    End Sub

    ''' <summary>Opens the page (or posts from <paramref name="html"/>, the page as last served), sets the fields named (by the end of their name) and clicks the button.</summary>
    Public Function PostBack(page As String, values As Dictionary(Of String, String), Optional button As String = Nothing, Optional html As String = Nothing) As HttpResponseMessage
        If html Is Nothing Then html = Client.GetStringAsync(Url & page).Result
        Dim form = Fields(html)
        Dim names = Regex.Matches(html, "name=""([^""]+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        For Each kv In values
            Dim name = If(names.FirstOrDefault(Function(n) n.EndsWith(kv.Key)), kv.Key)
            If kv.Value Is Nothing Then form.Remove(name) Else form(name) = kv.Value
        Next
        If button IsNot Nothing Then form(names.First(Function(n) n.EndsWith(button))) = "x"
        Dim body = String.Join("&", form.Select(Function(kv) WebUtility.UrlEncode(kv.Key) & "=" & WebUtility.UrlEncode(kv.Value)))
        Return Client.PostAsync(Url & page, New StringContent(body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result
    End Function

End Class

<CollectionDefinition("site004")>
Public Class Site004Collection
    Implements ICollectionFixture(Of Site004)
End Class
