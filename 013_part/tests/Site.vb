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
    Public Const ConnStr As String = "Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa"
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

    Public Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Using c As New SqlConnection(ConnStr)
            c.Open()
            Dim cmd As New SqlCommand(text, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
