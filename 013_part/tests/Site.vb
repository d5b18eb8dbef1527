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

    Private Shared Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The fields a browser posts for this page: enabled inputs, checked boxes, selected options.</summary>
    Public Shared Function Fields(html As String) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input\b[^>]*>")
            Dim tag = m.Value, name = Attr(tag, "name"), type = If(Attr(tag, "type"), "text")
            If name Is Nothing OrElse tag.Contains(" disabled=") OrElse type = "submit" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not tag.Contains(" checked=") Then Continue For
            f(name) = If(Attr(tag, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            If m.Groups(1).Value.Contains(" disabled=") Then Continue For
            Dim options = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>")
            If options.Count = 0 Then Continue For
            Dim chosen = options(0).Value
            For Each o As Match In options
                If o.Value.Contains(" selected=") Then chosen = o.Value
            Next
            f(Attr(m.Groups(1).Value, "name")) = Attr(chosen, "value")
        Next
        Return f
    End Function

    ''' <summary>Posts the page back as a browser does: a button click or an AutoPostBack control's change.</summary>
    Public Shared Function PostBack(client As HttpClient, url As String, html As String, changes As Dictionary(Of String, String), Optional button As String = Nothing, Optional target As String = "") As String
        Dim f = Fields(html)
        For Each kv In changes
            If kv.Value Is Nothing Then f.Remove(kv.Key) Else f(kv.Key) = kv.Value
        Next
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

    Public Shared Function Row(query As String, ParamArray values() As Object) As Dictionary(Of String, Object)
        Using c As New SqlConnection(ConnStr)
            c.Open()
            Dim cmd As New SqlCommand(query, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Return Nothing
                Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To r.FieldCount - 1
                    d(r.GetName(i)) = r.GetValue(i)
                Next
                Return d
            End Using
        End Using
    End Function

End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
