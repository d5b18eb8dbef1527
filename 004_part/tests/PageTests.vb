Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' 004's jobs through its pages as the site serves them, on rows of NodeIDs 4100-4399.
<Collection("site004")>
Public Class PageTests
    Implements IDisposable
    Private ReadOnly site As Site004

    Public Sub New(site As Site004)
        Me.site = site
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM Readings WHERE NodeID BETWEEN 4100 AND 4399; DELETE FROM WTRReadings WHERE NodeID BETWEEN 4100 AND 4399; DELETE FROM NodeStatus WHERE NodeID BETWEEN 4100 AND 4399; DELETE FROM NodeSettings WHERE NodeID BETWEEN 4100 AND 4399")
    End Sub

    Private Shared Sub AddNode(id As Integer, description As String, deviceType As String)
        Sql("INSERT INTO NodeSettings (NodeID, Description, Units, LCL, UCL, NodeDetail, DeviceType, DeviceDetail, DeviceID) VALUES (@p0, @p1, 'PSI', 0, 500, 'Pressure', @p2, @p2, @p0)", id, description, deviceType)
    End Sub

    ''' <summary>Readings of a node, one a second back from now, as one statement per 500 rows.</summary>
    Private Shared Sub AddReadings(id As Integer, values As IList(Of Double))
        Dim start = DateTime.Now.AddMinutes(-50)
        For first = 0 To values.Count - 1 Step 500
            Dim rows = Enumerable.Range(first, Math.Min(500, values.Count - first)).Select(Function(i) String.Format(Globalization.CultureInfo.InvariantCulture, "('{0:yyyy-MM-dd HH:mm:ss}', {1}, {2})", start.AddSeconds(i), id, values(i)))
            Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES " & String.Join(",", rows))
        Next
    End Sub

    Private Shared Function Body(r As Net.Http.HttpResponseMessage) As String
        Return r.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub TableShowsAndExportsTheChosenNodesReadings()
        AddNode(4101, "Kettle", "TALVITRA") : AddNode(4102, "Still", "TALVITRA")
        AddReadings(4101, {42.5}) : AddReadings(4102, {77.25})
        Dim page = Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"SelectedNodeID_TextBox", "4101-4102"}}, "Update_Button"))
        Assert.Contains(">42.5<", page)
        Assert.Contains(">77.25<", page)
        Dim export = site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"SelectedNodeID_TextBox", "4101"}}, "Export_Button")
        Assert.Contains("attachment", export.Content.Headers.ContentDisposition.ToString())
        Assert.Contains("42.5", Body(export))
        Assert.DoesNotContain("77.25", Body(export))
        Assert.DoesNotContain("__VIEWSTATE", Body(export))   ' the download ends with the data, not the page
    End Sub

    <Fact>
    Public Sub TableExportsACelsiusHumidityNodesLimitsInCelsius()
        Sql("INSERT INTO NodeSettings (NodeID, Description, Units, LCL, UCL, NodeDetail, DeviceType, DeviceDetail, DeviceID) VALUES (4107, 'Humid', 'C', 12820, 76880, 'LoRa, Mode_Standalone, Humidity', 'TALVITRA', 'TALVITRA', 4107)")
        AddReadings(4107, {59956})
        Dim export = Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"SelectedNodeID_TextBox", "4107"}}, "Export_Button"))
        Assert.Contains(vbTab & "Humid" & vbTab & "20 / 5" & vbTab & "80 / 30" & vbTab, export)   ' LCL 20 % / 5 °C, UCL 80 % / 30 °C
    End Sub

    ''' <summary>The start date picked from the calendar its button shows, or typed after a day range was chosen.</summary>
    <Fact>
    Public Sub TableStartDateFromTheCalendarOrTypedAfterADayRange()
        Const Field = "ctl00$ContentPlaceHolder1$"
        Dim startDate = Function(html As String) Regex.Match(html, "value=""([^""]*)""[^>]*name=""ctl00\$ContentPlaceHolder1\$StartDT_Text""").Groups(1).Value
        Dim page = Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{Field & "StartCalendarImageBtn.x", "5"}, {Field & "StartCalendarImageBtn.y", "5"}}))
        Dim day = Regex.Match(page, "__doPostBack\('ctl00\$ContentPlaceHolder1\$StartCalendar','(\d+)'\)").Groups(1).Value
        page = Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", Field & "StartCalendar"}, {"__EVENTARGUMENT", day}}, html:=page))
        Assert.Equal(New DateTime(2000, 1, 1).AddDays(CInt(day)).ToString("d", New Globalization.CultureInfo("en-US")), startDate(page))
        Assert.DoesNotContain("id=""ctl00_ContentPlaceHolder1_StartCalendar""", page)
        ' A browser that writes the day first reads the picked date back the same way, so the range holds today's reading.
        AddNode(4104, "Vat", "TALVITRA") : AddReadings(4104, {31.5})
        site.Client.DefaultRequestHeaders.Remove("Accept-Language") : site.Client.DefaultRequestHeaders.Add("Accept-Language", "de-DE")
        Try
            page = Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{Field & "StartCalendarImageBtn.x", "5"}, {Field & "StartCalendarImageBtn.y", "5"}}))
            day = Regex.Match(page, "__doPostBack\('ctl00\$ContentPlaceHolder1\$StartCalendar','(\d+)'\)").Groups(1).Value
            page = Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", Field & "StartCalendar"}, {"__EVENTARGUMENT", day}}, html:=page))
            Assert.Equal(New DateTime(2000, 1, 1).AddDays(CInt(day)).ToString("d", New Globalization.CultureInfo("de-DE")), startDate(page))
            Assert.Contains(">31,5<", Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"SelectedNodeID_TextBox", "4104"}}, "Update_Button", page)))
        Finally
            site.Client.DefaultRequestHeaders.Remove("Accept-Language") : site.Client.DefaultRequestHeaders.Add("Accept-Language", "en-US")
        End Try

        page = Body(site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", Field & "Menu1"}, {"__EVENTARGUMENT", "1"}}))
        Dim typed = site.PostBack("Table.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", Field & "StartDT_Text"}, {"StartDT_Text", "12/1/2026"}}, html:=page)
        Assert.Equal(Net.HttpStatusCode.OK, typed.StatusCode)
        Assert.Equal("12/1/2026", startDate(Body(typed)))
    End Sub

    <Fact>
    Public Sub FreezerAlarmHistoryListsDoorOpeningsAndExcursions()
        For channel = 0 To 3
            AddNode(4120 + channel, "Freezer " & channel, "WFM")
        Next
        Sql("UPDATE NodeSettings SET LCL = -25, UCL = -15 WHERE NodeID = 4122; UPDATE NodeSettings SET NodeDetail = 'BINARY-O/C' WHERE NodeID = 4123")
        For Each r In {({20, -20.0, 1.0}), ({10, -5.0, 0.0}), ({5, -20.0, 0.0})}
            Dim t = DateTime.Now.AddMinutes(-r(0)).AddSeconds(-DateTime.Now.Second)
            Sql("INSERT INTO WTRReadings (NodeID, Timestamp, Reading1, Reading2, Reading3, Reading4) VALUES (4120, @p0, 1, 2, @p1, @p2); INSERT INTO NodeStatus (NodeID, Timestamp, BatteryStatus) VALUES (4120, @p0, 3)", t, r(1), r(2))
        Next
        Dim page = Body(site.PostBack("AlarmHistory_freezer.aspx", New Dictionary(Of String, String) From {{"SelectedNodeID_TextBox", "4120"}}, "Update_Button"))
        Dim rows = Regex.Matches(page, "<td[^>]*>4120</td>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(2, rows.Count)
        Assert.Contains(">Upper Ctrl Limit<", rows(0))
        Assert.Contains(">OPEN<", rows(1))
    End Sub

    <Fact>
    Public Sub NodeStatusGreysNodesWithoutStatus()
        AddNode(4201, "Has status", "WFM") : AddNode(4202, "No status", "WFM")
        Sql("INSERT INTO NodeStatus (NodeID, Timestamp, BatteryStatus) VALUES (4201, @p0, 3)", DateTime.Now)
        Dim page = site.Client.GetStringAsync(Site004.Url & "NodeStatus.aspx").Result
        Assert.Matches("<tr style=""background-color:LightGrey;"">\s*<td>4202<", page)
        Assert.Matches("<tr>\s*<td>4201<", page)
    End Sub

    <Fact>
    Public Sub AlarmResetUpsClearsAllFlagsThenOneRow()
        AddNode(4301, "UPS1 Bank1 Batt1", "UPS") : AddNode(4302, "UPS1 Bank1 Batt2", "UPS")
        Sql("UPDATE NodeSettings SET LCL_Tripped = 1, UCL_Tripped = 1, BATT_Tripped = 1 WHERE NodeID IN (4301, 4302)")
        site.PostBack("AlarmReset_UPS.aspx", New Dictionary(Of String, String), "Button1")
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM NodeSettings WHERE NodeID IN (4301, 4302) AND (LCL_Tripped = 1 OR UCL_Tripped = 1)")))
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM NodeSettings WHERE NodeID IN (4301, 4302) AND BATT_Tripped = 1")))
        Dim page = site.Client.GetStringAsync(Site004.Url & "AlarmReset_UPS.aspx").Result
        Dim index = Regex.Matches(page, "<tr>\s*<td><a[^>]*>Reset</a></td><td>(\d+)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList().IndexOf("4302")
        site.PostBack("AlarmReset_UPS.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", "ctl00$ContentPlaceHolder1$GridView1"}, {"__EVENTARGUMENT", "Reset$" & index}})
        Assert.Equal(4301, CInt(Sql("SELECT NodeID FROM NodeSettings WHERE NodeID IN (4301, 4302) AND BATT_Tripped = 1")))
    End Sub

    <Fact>
    Public Sub GraphSavesTheChosenNodesPictureWhereTheRequestSays()
        AddNode(4103, "Boiler", "TALVITRA")
        AddReadings(4103, Enumerable.Range(0, 60).Select(Function(i) 100.0 + i).ToList())
        Dim file = Path.Combine(Site004.Folder, "c:/WGRlog/NodeReading_7_4103.png")
        IO.File.Delete(file)
        Dim range = "&SD=" & Uri.EscapeDataString(DateTime.Now.AddHours(-1).ToString("M/d/yyyy H:mm")) & "&ED=" & Uri.EscapeDataString(DateTime.Now.AddHours(1).ToString("M/d/yyyy H:mm"))
        site.Client.GetStringAsync(Site004.Url & "Graph.aspx?CR=1&SID=7&NID=4103&FP=c:%5CWGRlog" & range).Wait()
        Using bmp As New Bitmap(file)
            ' the series is drawn in the first colour of the page's palette
            Dim drawn = Enumerable.Range(0, bmp.Width \ 2).Any(Function(x) Enumerable.Range(0, bmp.Height \ 2).Any(Function(y) bmp.GetPixel(2 * x, 2 * y).ToArgb() = Color.SandyBrown.ToArgb()))
            Assert.True(drawn)
        End Using
        ' a site ID that names another folder writes nothing
        site.Client.GetStringAsync(Site004.Url & "Graph.aspx?CR=1&SID=1/../../x&NID=4103&FP=c:%5CWGRlog" & range).Wait()
        Assert.False(IO.File.Exists(Path.Combine(Site004.Folder, "c:/x_4103.png")))
    End Sub

    ''' <summary>Above the compression limit (2000 points) a steady node is drawn with at most half its points; below it, each point.</summary>
    <Fact>
    Public Sub GraphCompressesANodeWithManyPoints()
        AddNode(4104, "Steady", "TALVITRA") : AddNode(4105, "Few", "TALVITRA")
        AddReadings(4104, Enumerable.Repeat(50.0, 2100).ToList())
        AddReadings(4105, {1.0, 2, 3, 4, 5})
        Dim page = Body(site.PostBack("Graph.aspx", New Dictionary(Of String, String) From {{"SelectedNodeID_TextBox", "4104,4105"}, {"Tooltip_CheckBox", "on"}}, "AddNode_Button"))
        Dim tips = Regex.Matches(page, "<area [^>]*title='(\d+)&lt;br").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(5, tips.Where(Function(t) t = "4105").Count())
        Dim steady = tips.Where(Function(t) t = "4104").Count()
        Assert.InRange(steady, 1, 1050)
    End Sub

    <Fact>
    Public Sub AdminSavesTheDeviceListAndDeletesReadingsInARange()
        Dim oldList = Sql("SELECT Modem_PhoneNum FROM SiteSettings")
        Try
            Dim page = Body(site.PostBack("admin.aspx", New Dictionary(Of String, String) From {{"DeviceType_CheckBoxList$0", Nothing}, {"DeviceType_CheckBoxList$1", "WFM"}, {"DeviceType_CheckBoxList$3", "WBM"}}, "Update_Button"))
            Assert.Equal(";WFM;WBM", Sql("SELECT Modem_PhoneNum FROM SiteSettings"))
            Assert.Contains(">WBM<", page)
            site.PostBack("admin.aspx", New Dictionary(Of String, String) From {{"DeviceType_CheckBoxList$0", "TALVITRA/WTR"}, {"DeviceType_CheckBoxList$1", Nothing}, {"DeviceType_CheckBoxList$3", "WBM"}}, "Update_Button")
            Assert.Equal(";TALVITRA/WTR;WBM", Sql("SELECT Modem_PhoneNum FROM SiteSettings"))
            ' the default page file (named c:\\wgrlog\\default.aspx, which Mono's path mapping can't open again): read by cat
            Dim cat = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("sh", "-c ""cat " & Site004.Folder & "/*wgrlog*default.aspx""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Assert.Contains("Response.Redirect(""Default_TALVITRA.aspx"")", cat.StandardOutput.ReadToEnd())
            ' the log viewer with no file chosen
            Assert.Equal(Net.HttpStatusCode.OK, site.PostBack("admin.aspx", New Dictionary(Of String, String) From {{"ListBox1", Nothing}}, "Button7").StatusCode)
        Finally
            Sql("UPDATE SiteSettings SET Modem_PhoneNum = @p0", oldList)
        End Try
        Sql("INSERT INTO Readings (Timestamp, NodeID, Data) VALUES ('2001-01-01 10:00', 4106, 1), ('2001-01-03 10:00', 4106, 2)")
        site.PostBack("admin.aspx", New Dictionary(Of String, String) From {{"StartDT_TextBox", "1/1/2001"}, {"EndDT_TextBox", "1/2/2001"}}, "Delete_Button")
        Assert.Equal(2.0, CDbl(Sql("SELECT SUM(Data) FROM Readings WHERE NodeID = 4106")))
    End Sub
End Class

' The chart data model the graph pages bind their series to.
Public Class ChartModelTests
    <Fact>
    Public Sub ModelReadsTimeAndValueColumnsAndHasNoPointsWithoutATable()
        Dim t As New DataTable()
        t.Columns.Add("X", GetType(DateTime)) : t.Columns.Add("Y")
        t.Rows.Add(#3/5/2024 10:00:00 AM#, "12.5") : t.Rows.Add(#3/5/2024 11:00:00 AM#, "-3")
        Dim model As New ChartImportData.ChartOversizedDataBindModel(Nothing, t, "X", "Y")
        Assert.Equal(2, model.Count)
        Assert.Equal(#3/5/2024 11:00:00 AM#, model.GetXData(1))
        Assert.Equal(#3/5/2024 10:00:00 AM#.ToOADate(), model.GetX(0))
        Assert.Equal({-3.0}, model.GetY(1))
        Assert.Equal(0, New ChartImportData.ChartOversizedDataBindModel(Nothing, Nothing, "X", "Y").Count)
    End Sub
End Class
