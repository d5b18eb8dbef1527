Imports System.IO
Imports System.Net
Imports Xunit

' Jobs of the site frame (013): login, master page, LogData, default.aspx, against the served site.
<Collection("site")>
Public Class FrameTests
    <Fact>
    Public Sub LoginRedirectsMasterAndRefusesAWrongPassword()
        Dim client = Site.NewClient()
        Dim wrong = Site.Login(client, "wrong", "/LogData.aspx")
        Assert.Equal(HttpStatusCode.OK, wrong.StatusCode)
        Assert.Contains("Your login attempt was not successful", wrong.Content.ReadAsStringAsync().Result)
        Dim right = Site.Login(client, "Talvitra1", "/LogData.aspx?NODECONFIG")
        Assert.Equal(HttpStatusCode.Found, right.StatusCode)
        Assert.EndsWith("/LogData.aspx?NODECONFIG", right.Headers.Location.ToString())
        Assert.Equal(HttpStatusCode.OK, client.GetAsync(Site.Url & "LogData.aspx?NODECONFIG").Result.StatusCode)
        Assert.Equal(HttpStatusCode.Found, Site.NewClient().GetAsync(Site.Url & "LogData.aspx").Result.StatusCode)
    End Sub

    <Fact>
    Public Sub MasterPageShowsSiteNameAndMenuOfTheDeviceList()
        Dim oldName = Sql("SELECT Sitename FROM SiteSettings")
        Dim oldList = Sql("SELECT Modem_PhoneNum FROM SiteSettings")
        Dim client = Site.NewClient()
        Site.Login(client, "Talvitra1")
        Try
            Sql("UPDATE SiteSettings SET Sitename = @p0, Modem_PhoneNum = @p1", "Plant 13000", ";TALVITRA/WTR;WFM")
            Dim page = client.GetStringAsync(Site.Url & "default.aspx").Result
            Assert.Contains(">Plant 13000<", page)
            Assert.Contains(">WFM<", page)
            Assert.Contains("Default_Freezer.aspx", page)
            Assert.DoesNotContain(">Reports<", page)

            Sql("UPDATE SiteSettings SET Modem_PhoneNum = @p0", ";WSTM")
            page = client.GetStringAsync(Site.Url & "default.aspx").Result
            Assert.Contains(">Reports<", page)
            Assert.Contains("href=""ExeSummary_ST.aspx""", page)
            Assert.Matches("href=""Default_ST.aspx""[^>]*>Readings<", page)
            Assert.DoesNotContain("Default_TALVITRA.aspx", page)
        Finally
            Sql("UPDATE SiteSettings SET Sitename = @p0, Modem_PhoneNum = @p1", oldName, oldList)
        End Try
    End Sub

    <Fact>
    Public Sub LogDataShowsTheTraceLogThatCGlobalWrites()
        Dim text = "NodeID 13001 added " & Guid.NewGuid().ToString("N")
        Dim cwd = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = Site.Folder   ' the site's working folder
            Call New CGlobal().Log(text, "NodeConfig_Trace", "")
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        Dim client = Site.NewClient()
        Site.Login(client, "Talvitra1")
        Assert.Contains(text, client.GetStringAsync(Site.Url & "LogData.aspx?NODECONFIG").Result)
        Assert.DoesNotContain(text, client.GetStringAsync(Site.Url & "LogData.aspx?SITESETTINGS").Result)
    End Sub

    <Fact>
    Public Sub DefaultPageOpens()
        Dim client = Site.NewClient()
        Site.Login(client, "Talvitra1")
        Dim answer = client.GetAsync(Site.Url & "default.aspx").Result
        Assert.Equal(HttpStatusCode.OK, answer.StatusCode)
        Dim page = answer.Content.ReadAsStringAsync().Result
        Assert.Contains("ctl00_ContentPlaceHolder1_Tabs", page)
        Assert.Contains("ctl00_ContentPlaceHolder1_SiteName_TextBox", page)
    End Sub
End Class
