Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' The started site (start.sh site, after the build) and a browser's side of it: login, postbacks of the
' page's own form fields, uploads, the grids' cells; rows of 007's range (NodeIDs 7000-7999) in the database.
Public Class Web7
    Public Const Url As String = "http://127.0.0.1:8080/"
    Public Const P As String = "ctl00$ContentPlaceHolder1$"

    Public Sub New()
        Dim p = Process.Start(New ProcessStartInfo("bash", Environment.GetEnvironmentVariable("SUITE_ROOT") & "/start.sh site nobuild") With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    Public Client As HttpClient

    ''' <summary>A browser logged in as master (a fresh session and cookies).</summary>
    Public Function LogIn() As Web7
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False})
        Client.DefaultRequestHeaders.Add("Accept-Language", "en-US")
        Dim form = [Get]("login.aspx")
        Post("login.aspx", form, New Dictionary(Of String, String) From {{"Login1$UserName", "master"}, {"Login1$Password", "Talvitra1"}, {"Login1$LoginButton", "Log In"}})
        Return Me
    End Function

    Public Function [Get](page As String) As String
        Dim r = Client.GetAsync(Url & page).Result
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Return r.Content.ReadAsStringAsync().Result
    End Function

    Public Function Post(page As String, html As String, changes As Dictionary(Of String, String)) As HttpResponseMessage
        Return Client.PostAsync(Url & page, New FormUrlEncodedContent(Fields(html, changes))).Result
    End Function

    ''' <summary>Posts back and returns the page it answers with.</summary>
    Public Function PostBack(page As String, html As String, changes As Dictionary(Of String, String)) As String
        Dim r = Post(page, html, changes)
        Dim answer = r.Content.ReadAsStringAsync().Result
        Assert.True(r.StatusCode = HttpStatusCode.OK, r.StatusCode.ToString() & " " & Regex.Match(answer, "\[System\.\w+Exception\][^<]*").Value)
        Return answer
    End Function

    Public Function Upload(page As String, html As String, changes As Dictionary(Of String, String), fileField As String, data As String) As String
        Dim content As New MultipartFormDataContent()
        For Each f In Fields(html, changes)
            content.Add(New StringContent(f.Value), f.Key)
        Next
        content.Add(New ByteArrayContent(System.Text.Encoding.UTF8.GetBytes(data)), fileField, "Nodeconfiguration.xls")
        Return Client.PostAsync(Url & page, content).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The rows of the grid with this id, each cell as "colour|text".</summary>
    Public Shared Function Grid(html As String, id As String) As List(Of String())
        Dim i = html.IndexOf("<table id=""" & id & """")
        Assert.True(i >= 0, id)
        Dim rows As New List(Of String())
        For Each tr As Match In Regex.Matches(html.Substring(i, html.IndexOf("</table>", i) - i), "<tr>(.*?)</tr>", RegexOptions.Singleline)
            rows.Add((From c As Match In Regex.Matches(tr.Groups(1).Value, "<t[hd](?: style=""([^""]*)"")?[^>]*>(.*?)</t[hd]>", RegexOptions.Singleline)
                      Select Regex.Match(c.Groups(1).Value, "background-color:([^;]*)").Groups(1).Value & "|" & WebUtility.HtmlDecode(c.Groups(2).Value)).ToArray())
        Next
        Return rows
    End Function

    ''' <summary>The grid's row whose cell in column <paramref name="col"/> reads <paramref name="text"/>.</summary>
    Public Shared Function Row(html As String, id As String, col As Integer, text As String) As String()
        Return Grid(html, id).Single(Function(r) r.Length > col AndAlso r(col).EndsWith("|" & text))
    End Function

    Public Shared Function Text(html As String, id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(html, "id=""ctl00_ContentPlaceHolder1_" & id & """[^>]*>([^<]*)").Groups(1).Value)
    End Function

    ''' <summary>Removes every row of 007's range.</summary>
    Public Shared Sub Clear()
        For Each t In {"Readings", "WTRReadings", "NodeStatus"}
            Sql("DELETE FROM " & t & " WHERE NodeID BETWEEN 7000 AND 7999")
        Next
        Sql("DELETE FROM NodeSettings WHERE NodeID BETWEEN 7000 AND 7999")
        Sql("DELETE FROM DeviceInfo WHERE DeviceID BETWEEN 7000 AND 7999")
    End Sub

    Public Shared Sub Node(id As Integer, description As String, units As String, lcl As Double, ucl As Double, detail As String, family As String,
                           Optional precision As Object = 2, Optional tripped As Boolean = False, Optional threshold As Integer = 1)
        Sql("INSERT INTO NodeSettings (NodeID, Description, SampleRateSec, Units, MinValue, MaxValue, LCL, UCL, DeviceID, Precision, NodeDetail, NodeConfigDetail, " &
            "DeviceType, DeviceDetail, Excursion_Limit, SMSAlarm, LCL_Tripped, UCL_Tripped, BATT_Tripped) VALUES (@p0, @p1, 60, @p2, 0, 100, @p3, @p4, @p0, @p5, @p6, '', @p7, @p8, @p9, @p10, @p10, @p10, @p10)",
            id, description, units, lcl, ucl, If(precision, DBNull.Value), detail, If(family = "WFM" OrElse family = "WSTM", family, If(family = "WBC" OrElse family = "WBM", "UPS", "TALVITRA")), family, threshold, tripped)
    End Sub

    Public Shared Sub Reading(id As Integer, value As Double, Optional secondsAgo As Integer = 30, Optional battery As Object = Nothing, Optional error1 As Integer = 0)
        Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES (@p0, @p1, @p2)", Date.Now.AddSeconds(-secondsAgo), id, value)
        If battery IsNot Nothing Then Sql("INSERT INTO NodeStatus (NodeID, Timestamp, BatteryStatus, Health1, Error1, Error2, Error3) VALUES (@p0, @p1, @p2, 0, @p3, 0, 0)", id, Date.Now.AddSeconds(-secondsAgo), battery, error1)
    End Sub
End Class

<CollectionDefinition("site007")>
Public Class Site007Collection
    Implements ICollectionFixture(Of Web7)
End Class
