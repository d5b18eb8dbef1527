Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' 007's pages through the served site (start.sh site), logged in as master, on rows of 007's range.
<Collection("site007")>
Public Class PageTests
    Implements IDisposable
    ReadOnly W As Web7
    Const P As String = Web7.P

    Public Sub New(web As Web7)
        W = web.LogIn()
        Web7.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Web7.Clear()
    End Sub

    ''' <summary>The data rows of an asp:GridView, each as its cells' text.</summary>
    Shared Function GridView(html As String) As List(Of String)
        Dim i = html.IndexOf("id=""ctl00_ContentPlaceHolder1_GridView1""")
        Return (From m As Match In Regex.Matches(html.Substring(i, html.IndexOf("</table>", i) - i), "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
                Select "|" & String.Join("|", From c As Match In Regex.Matches(m.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline)
                                              Select Regex.Replace(c.Groups(1).Value, "<[^>]*>", "").Trim()) & "|").Skip(1).ToList()
    End Function

    <Fact>
    Public Sub ReadingsShowEachStatusTheAlarmAndExport()
        Web7.Node(7001, "ok", "C", 10, 50, "Analog", "TALVITRA") : Web7.Reading(7001, 20.456, battery:=50)
        Web7.Node(7002, "nodata", "C", 10, 50, "Analog", "TALVITRA")
        Web7.Node(7003, "inactive", "C", 10, 50, "Analog", "TALVITRA") : Web7.Reading(7003, 20, 3600)
        Web7.Node(7004, "error", "C", 10, 50, "Analog", "TALVITRA") : Web7.Reading(7004, 20, battery:=50, error1:=5)
        Web7.Node(7005, "below", "C", 10, 50, "Analog", "WTR") : Web7.Reading(7005, 5)
        Web7.Node(7006, "above", "C", 10, 50, "Analog", "TALVITRA") : Web7.Reading(7006, 60)
        Web7.Node(7007, "lowbatt", "C", 10, 50, "Analog", "TALVITRA") : Web7.Reading(7007, 20, battery:=10)
        Web7.Node(7008, "lorahum", "C", 185130, 200000, "LoRa Humidity", "TALVITRA", -1) : Web7.Reading(7008, 190000)
        Dim page = W.Get("Default_TALVITRA.aspx")
        Const grid = "ctl00_ContentPlaceHolder1_GridGroupingControl_TALVITRA"
        For Each expected In {"7001 White OK", "7002 LightGrey No Data", "7003 LightBlue Inactive", "7004 LightPink Error-5",
                              "7005 PeachPuff Lower Ctl Limit", "7006 PeachPuff Upper Ctl Limit", "7007 Yellow Low Battery"}
            Dim parts = expected.Split({" "c}, 3)
            Dim r = Web7.Row(page, grid, 1, parts(0))
            Assert.Equal(parts(1) & "|" & parts(2), r(12))
        Next
        Dim lora = Web7.Row(page, grid, 0, "lorahum")
        Assert.Equal({"White|0/0/27/96", "White|48% / 74.2", "White|64 / 78", "White|42 / 72", "White|OK"}, {lora(1), lora(3), lora(8), lora(9), lora(12)})
        Assert.Equal("White|20.46", Web7.Row(page, grid, 1, "7001")(3))
        Assert.Contains("style=""background-color:Red;""", Regex.Match(page, "<input[^>]*Button1[^>]*>").Value)

        Sql("INSERT INTO NodeSettings (NodeID, SampleRateSec) VALUES (7999, NULL)") ' the node list's read fails on it (as on others' rows): then Mono's Response.End left its abort pending
        For i = 1 To 15 ' every time: the file alone, ending with its last row
            Dim export = W.Post("Default_TALVITRA.aspx", page, Change(P & "Export_Button", "Export"))
            Assert.Equal("attachment; filename=TALVITRAReadings.xls", export.Content.Headers.ContentDisposition.ToString())
            Dim file = export.Content.ReadAsStringAsync().Result
            Assert.Contains("nodata" & vbTab & "7002" & vbTab, file)
            Assert.Matches("lorahum\t0/0/27/96\t[^\t]*\t48% / 74.2\tC\t", file)
            Assert.Contains(vbTab & "No Data" & vbTab, file)
            Assert.Matches("\t\r?\n\z", file)
        Next
    End Sub

    <Fact>
    Public Sub ALowBatteryWithNoExcursionTurnsTheAlarmRedAndShowsOnALoRaHumidityNodeInItsLimits()
        Web7.Node(7021, "fine", "C", 10, 50, "Analog", "TALVITRA") : Web7.Reading(7021, 20, battery:=50)
        Web7.Node(7022, "lorahum", "C", 185130, 200000, "LoRa Humidity", "TALVITRA", -1) : Web7.Reading(7022, 190000, battery:=10)
        Dim page = W.Get("Default_TALVITRA.aspx")
        Assert.Equal("Yellow|Low Battery", Web7.Row(page, "ctl00_ContentPlaceHolder1_GridGroupingControl_TALVITRA", 0, "lorahum")(12))
        Assert.Matches("title=""Lower Battery""[^>]*background-color:Red;", Regex.Match(page, "<input[^>]*Button1[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub ReadingsFollowPrecisionOrRangeAndTheDeviceListRedirects()
        Web7.Node(7011, "range", "C", 0, 100, "Analog", "TALVITRA", Nothing) : Web7.Reading(7011, 12.3456)
        Web7.Node(7012, "fixed", "C", 0, 100, "Analog", "TALVITRA", 3) : Web7.Reading(7012, 12.3456)
        Web7.Node(7013, "door", "C", 0, 100, "BINARY-O/O", "TALVITRA", -1) : Web7.Reading(7013, 1)
        Dim page = W.Get("Default_TALVITRA.aspx")
        Const grid = "ctl00_ContentPlaceHolder1_GridGroupingControl_TALVITRA"
        Assert.Equal({"White|12.3", "White|12.346", "White|ON"}, {"range", "fixed", "door"}.Select(Function(d) Web7.Row(page, grid, 0, d)(3)).ToArray())

        Dim old = Sql("SELECT Modem_PhoneNum FROM SiteSettings")
        Try
            For Each c In {";WBM Default_UPS.aspx", " Admin.aspx"}
                Sql("UPDATE SiteSettings SET Modem_PhoneNum = @p0", c.Split(" "c)(0))
                Dim r = W.Client.GetAsync(Web7.Url & "Default_TALVITRA.aspx").Result
                Assert.Equal(HttpStatusCode.Found, r.StatusCode)
                Assert.EndsWith("/" & c.Split(" "c)(1), r.Headers.Location.ToString())
                Assert.Equal(HttpStatusCode.OK, W.Client.GetAsync(New Uri(New Uri(Web7.Url), r.Headers.Location)).Result.StatusCode)
            Next
            Sql("UPDATE SiteSettings SET Modem_PhoneNum = @p0", ";TALVITRA/WTR;WFM")
            Assert.Equal(HttpStatusCode.OK, W.Client.GetAsync(Web7.Url & "Default_TALVITRA.aspx").Result.StatusCode)
        Finally
            Sql("UPDATE SiteSettings SET Modem_PhoneNum = @p0", old)
        End Try
    End Sub

    <Fact>
    Public Sub UpsCurrentReadingsAlarmAndExport()
        Web7.Node(7101, "UPS1 current", "A", -10, 10, "Analog", "WBC") : Web7.Reading(7101, 5)
        Web7.Node(7102, "UPS2 current", "A", -10, 10, "Analog", "WBC") : Web7.Reading(7102, 25)
        Dim page = W.Get("UPS_Current_Reading.aspx")
        Const grid = "ctl00_ContentPlaceHolder1_GridGroupingControl_WBC"
        Assert.Equal("|5", Web7.Row(page, grid, 0, "7101")(3))
        Assert.Equal("PeachPuff|25", Web7.Row(page, grid, 0, "7102")(3))
        Assert.Contains("background-color:Red;", Regex.Match(page, "<input[^>]*Button1[^>]*>").Value)
        Sql("INSERT INTO NodeSettings (NodeID, SampleRateSec) VALUES (7999, NULL)") ' the node list's read fails on it (as on others' rows): then Mono's Response.End left its abort pending
        For i = 1 To 15 ' every time: the file alone, ending with its last row
            Dim export = W.Post("UPS_Current_Reading.aspx", page, Change(P & "Export_Button", "Export"))
            Assert.Equal("attachment; filename=WBCReadings.xls", export.Content.Headers.ContentDisposition.ToString())
            Dim file = export.Content.ReadAsStringAsync().Result
            Assert.Contains("7102" & vbTab & "UPS2 current" & vbTab, file)
            Assert.Matches("\t\r?\n\z", file)
        Next
    End Sub

    <Fact>
    Public Sub UpsAlarmHistoryByFilterRangeAndMenuWithExport()
        W.Get("AlarmHistory_UPS.aspx") ' opens without battery nodes too
        For Each b In {7200, 7210}
            Web7.Node(b, "U7_B1_" & (b - 7190) \ 10, "mV", 1000, 2000, "Analog", "WBM")
            Web7.Node(b + 1, "U7_B1_" & (b - 7190) \ 10 & " T", "C", 0, 40, "Analog", "WBM")
            Web7.Node(b + 2, "U7_B1_" & (b - 7190) \ 10 & " R", "mOhm", 0, 50, "Analog", "WBM")
        Next
        Dim minute = Date.Now.AddSeconds(-Date.Now.Second)
        For Each r In {"7200 60 2500 20", "7200 50 1500 20", "7210 40 1500 45", "7200 4320 500 20"}
            Dim v = r.Split(" "c)
            Sql("INSERT INTO WTRReadings (NodeID, Timestamp, Reading1, Reading2, Reading3) VALUES (@p0, @p1, @p2, @p3, 10)", CInt(v(0)), minute.AddMinutes(-CInt(v(1))), CInt(v(2)), CInt(v(3)))
        Next
        Const grid = "ctl00_ContentPlaceHolder1_GridGroupingControl_UPSAlarmHistory"
        Dim page = W.Get("AlarmHistory_UPS.aspx")
        page = W.PostBack("AlarmHistory_UPS.aspx", page, Change(P & "Update_Button", "Update"))
        Dim rows = Web7.Grid(page, grid).Where(Function(r) r(0).StartsWith("|72")).Select(Function(r) r(0) & r(2) & r(6) & r(7)).ToList()
        Assert.Equal({"|7200|2500|Upper Ctrl Limit|", "|7210|1500||Upper Ctrl Limit"}, rows)

        page = W.PostBack("AlarmHistory_UPS.aspx", page, Change("__EVENTTARGET", P & "Menu1", "__EVENTARGUMENT", "1"))
        Dim endDate = Date.Parse(Regex.Match(page, "value=""([^""]*)""[^>]*EndDT_TextBox").Groups(1).Value, Globalization.CultureInfo.GetCultureInfo("en-US"))
        Assert.Equal(endDate.AddDays(-7).ToString("M/d/yyyy"), Regex.Match(page, "value=""([^""]*)""[^>]*StartDT_TextBox").Groups(1).Value)
        page = W.PostBack("AlarmHistory_UPS.aspx", page, Change(P & "Update_Button", "Update"))
        Assert.Equal(3, Web7.Grid(page, grid).Where(Function(r) r(0).StartsWith("|72")).Count)

        page = W.PostBack("AlarmHistory_UPS.aspx", page, Change(P & "UPS_DropDownList", "U7", P & "Bank_DropDownList", "B1", P & "Battery_ListBox", "2", P & "Update_Button", "Update"))
        Assert.Equal({"|7210"}, Web7.Grid(page, grid).Skip(1).Select(Function(r) r(0)).ToArray())
        Dim none = W.PostBack("AlarmHistory_UPS.aspx", page, Change(P & "Bank_DropDownList", "B1", P & "Battery_ListBox", Nothing, P & "Update_Button", "Update"))
        Assert.Equal("", Web7.Text(none, "ErrorDisplay_Label"))
        Dim bad = W.PostBack("AlarmHistory_UPS.aspx", page, Change(P & "StartDT_TextBox", "13/45/2026", P & "Update_Button", "Update"))
        Assert.Equal("Please verify the input and try again.", Web7.Text(bad, "ErrorDisplay_Label"))
        Dim export = W.Post("AlarmHistory_UPS.aspx", page, Change(P & "Export_Button", "Export"))
        Assert.Equal("attachment; filename=AlarmTableHistory_WBM.xls", export.Content.Headers.ContentDisposition.ToString())
        Dim file = export.Content.ReadAsStringAsync().Result
        Assert.StartsWith("NodeID" & vbTab & "TimeStamp" & vbTab & "Voltage(mV)" & vbTab & "Temperature(C)", file)
        Assert.Contains(vbLf & "7210" & vbTab, file)
    End Sub

    <Fact>
    Public Sub AlarmResetClearsAllOrOneRowsTripFlags()
        Web7.Node(7001, "ok", "C", 10, 50, "Analog", "TALVITRA", tripped:=True)
        Web7.Node(7008, "lorahum", "C", 185130, 200000, "LoRa Humidity", "TALVITRA", -1, True, 5 + 7 * 65536)
        Web7.Node(7101, "current", "A", -10, 10, "Analog", "WBC", tripped:=True)
        Web7.Node(7300, "freezer0", "C", -30, -10, "Analog", "WFM", tripped:=True)
        Web7.Node(7301, "freezer1", "C", -30, -10, "Analog", "WFM", tripped:=True)
        Dim flags = Function(id As Integer) CStr(Sql("SELECT CONCAT(LCL_Tripped, UCL_Tripped, BATT_Tripped) FROM NodeSettings WHERE NodeID = @p0", id))
        Dim tripped = flags(7001)

        Dim page = W.Get("AlarmReset_Freezer.aspx")
        page = W.PostBack("AlarmReset_Freezer.aspx", page, Change("__EVENTTARGET", P & "GridView1", "__EVENTARGUMENT", "Reset$" & GridView(page).FindIndex(Function(r) r.Contains("|7301|"))))
        Assert.NotEqual(tripped, flags(7301))
        Assert.Equal(tripped, flags(7300))
        W.PostBack("AlarmReset_Freezer.aspx", page, Change(P & "Button1", "Reset All"))
        Dim resetAll = flags(7300)
        Assert.Equal(flags(7301).Substring(0, 2), resetAll.Substring(0, 2))
        Assert.Equal(tripped.Substring(2), resetAll.Substring(2))

        page = W.Get("AlarmReset.aspx")
        Dim lora = GridView(page).Single(Function(r) r.Contains("lorahum"))
        Assert.Contains("|0/0/27/96|lorahum|C|", lora)
        Assert.Contains("|42 / 72|64 / 78|", lora)
        Assert.Contains("|5 / 7|", lora)
        page = W.PostBack("AlarmReset.aspx", page, Change("__EVENTTARGET", P & "GridView1", "__EVENTARGUMENT", "Reset$" & GridView(page).IndexOf(lora)))
        Assert.Equal(flags(7301), flags(7008))
        Assert.Equal(tripped, flags(7001))
        W.PostBack("AlarmReset.aspx", page, Change(P & "Button1", "Reset All"))
        Assert.Equal(resetAll, flags(7001))
        Assert.Equal(tripped, flags(7101))
    End Sub

    <Fact>
    Public Sub AlarmResetShowsAndResetsAHumidityNodeWithALimitBelowZero()
        Web7.Node(7457, "hum7457", "C", 16751636, 76880, "LoRa, Mode_Standalone, Humidity", "TALVITRA", -1, True) ' LCL 20 % / -10.0 °C
        Dim page = W.Get("AlarmReset.aspx")
        Dim row = GridView(page).Single(Function(r) r.Contains("|hum7457|"))
        Assert.Contains("|20 / -10|80 / 30|", row)
        W.PostBack("AlarmReset.aspx", page, Change("__EVENTTARGET", P & "GridView1", "__EVENTARGUMENT", "Reset$" & GridView(page).IndexOf(row)))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM NodeSettings WHERE NodeID = 7457 AND (LCL_Tripped = @p0 OR UCL_Tripped = @p0)", True)))
    End Sub

    <Fact>
    Public Sub NodeConfigListsDeletesExportsAndImports()
        Web7.Node(7001, "ok", "C", 10, 50, "Analog", "TALVITRA")
        Web7.Node(7003, "third", "C", 10, 50, "Analog", "TALVITRA")
        Web7.Node(7300, "freezer", "C", -30, -10, "Analog", "WFM")
        ' 40 % / -10.0 C (14 F), 70 % / 30.0 C (86 F), excursion limits 3 and 5
        Web7.Node(7008, "hum", "F", (-100 << 8) + 40, (300 << 8) + 70, "LoRa Humidity", "TALVITRA", -1, threshold:=(5 << 16) + 3)
        Const grid = "ctl00_ContentPlaceHolder1_GridGroupingControl_Nodeconfig"
        Dim page = W.Get("NodeConfig.aspx?DeviceDetail=WFM")
        Assert.Equal({"|Edit", "|NodeID", "|DeviceID", "|Description", "|SMSAlarm", "|DeviceDetail"}, Web7.Grid(page, grid)(0))
        Web7.Row(page, grid, 1, "7300")
        page = W.Get("NodeConfig.aspx?DeviceDetail=TALVITRA")
        Assert.DoesNotContain("|Manufacturer", Web7.Grid(page, grid)(0))
        Assert.Equal("|third", Web7.Row(page, grid, 0, "7003")(1))
        Assert.Contains("var str1=&#39;NodeDetails.aspx?NodeID=&#39;+NodeID+&#39;&amp;DeviceDetail=TALVITRA/WTR&#39;;if ((NodeID>0) || (NodeID==&#39;&#39;)) { openPopup(str1)", page)

        Dim export = W.Post("NodeConfig.aspx?DeviceDetail=TALVITRA", page, Change(P & "FileExport_Button", "Export"))
        Assert.Equal("attachment; filename=Nodeconfiguration.xls", export.Content.Headers.ContentDisposition.ToString())
        Dim lines = export.Content.ReadAsStringAsync().Result.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("", lines.Last())
        Dim line3 = lines.Single(Function(l) l.StartsWith("7003" & vbTab))
        Assert.StartsWith("7003" & vbTab & "third" & vbTab & "60" & vbTab & "C" & vbTab & "0" & vbTab & "100" & vbTab & "10" & vbTab & "50" & vbTab & "False", line3)
        Dim file = lines(0) & vbCrLf & lines.Single(Function(l) l.StartsWith("7001" & vbTab)).Replace(vbTab & "ok" & vbTab, vbTab & "edited" & vbTab) & vbCrLf &
                   line3.Replace("7003", "7009") & vbCrLf & lines.Single(Function(l) l.StartsWith("0/0/27/96" & vbTab)).Replace(vbTab & "hum" & vbTab, vbTab & "hum2" & vbTab) & vbCrLf
        page = W.Upload("NodeConfig.aspx?DeviceDetail=TALVITRA", page, Change(P & "FileImport_Button", "Import"), P & "FileUpload1", file)
        Assert.Equal("", Web7.Text(page, "ErrorDisplay_Label"))
        Assert.Equal("edited", Sql("SELECT Description FROM NodeSettings WHERE NodeID = 7001"))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM NodeSettings WHERE NodeID = 7009 AND DeviceID = 7009 AND Description = 'third' AND SMSAlarm = @p0", False)))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM NodeSettings WHERE NodeID = 7008 AND DeviceID = 7008 AND Description = 'hum2' AND LCL = @p0 AND UCL = @p1 AND Excursion_Limit = @p2",
                                 (-100 << 8) + 40, (300 << 8) + 70, (5 << 16) + 3)))

        Web7.Reading(7009, 1)
        page = W.PostBack("NodeConfig.aspx?DeviceDetail=TALVITRA", W.Get("NodeConfig.aspx?DeviceDetail=TALVITRA"), Change(P & "NodeIDTextBox", "7009", P & "Delete_Button", "Delete"))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM NodeSettings WHERE NodeID = 7009")) + CInt(Sql("SELECT COUNT(*) FROM Readings WHERE NodeID = 7009")))
        Assert.Contains("NodeID 7009 deleted.", W.Get("logdata.aspx?NODECONFIG"))
        page = W.PostBack("NodeConfig.aspx?DeviceDetail=TALVITRA", page, Change(P & "NodeIDTextBox", "7x", P & "Delete_Button", "Delete"))
        Assert.Equal("Please verify the input and try again.", Web7.Text(page, "ErrorDisplay_Label"))
    End Sub

    <Fact>
    Public Sub NodeConfigExportsEachWstmDeviceWithItsOwnChannels()
        Dim file = "header" & vbCrLf & String.Concat(From id In {7600, 7650} Select String.Join(vbTab, id, "Trap", "600", "C", "-1", "WSTM_Node", "Inlet" & id, "WSTM", "WSTM", "Trap" & id, "Loc" & id,
                   "M1", "Unknown", "Unknown", "Unknown", "", "10", "", "Profile" & id, "True", "2", "1", "2", "3", "4", "5", id, "Outlet" & id) & vbCrLf)
        Dim page = W.Get("NodeConfig.aspx?DeviceDetail=WSTM")
        page = W.Upload("NodeConfig.aspx?DeviceDetail=WSTM", page, Change(P & "FileImport_Button", "Import"), P & "FileUpload1", file)
        Assert.Equal("Trap7600 Loc7600 3", Sql("SELECT CONCAT(d.Name, ' ', d.Location, ' ', COUNT(*)) FROM DeviceInfo d JOIN NodeSettings n ON n.DeviceID = d.DeviceID WHERE d.DeviceID = 7600 GROUP BY d.Name, d.Location"))
        ' an edit of two channels (the export's order must not follow where the rows were last written)
        Sql("UPDATE NodeSettings SET SampleRateSec = 600 WHERE NodeID IN (7600, 7601)")
        Dim export = W.Post("NodeConfig.aspx?DeviceDetail=WSTM", page, Change(P & "FileExport_Button", "Export")).Content.ReadAsStringAsync().Result
        For Each id In {7600, 7650}
            Dim cells = export.Split({vbCrLf}, StringSplitOptions.None).Single(Function(l) l.StartsWith(id & vbTab)).Split(CChar(vbTab))
            Assert.Equal({"Trap" & id, "Inlet" & id, "Loc" & id, "Outlet" & id}, {cells(9), cells(6), cells(10), cells(27)})
        Next
        W.Upload("NodeConfig.aspx?DeviceDetail=WSTM", page, Change(P & "FileImport_Button", "Import"), P & "FileUpload1", export)
        Assert.Equal("Inlet7600 Outlet7600", Sql("SELECT CONCAT(a.NodeConfigDetail, ' ', b.NodeConfigDetail) FROM NodeSettings a, NodeSettings b WHERE a.NodeID = 7600 AND b.NodeID = 7601"))
        W.PostBack("NodeConfig.aspx?DeviceDetail=WSTM", page, Change(P & "NodeIDTextBox", "7600", P & "Delete_Button", "Delete"))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM DeviceInfo WHERE DeviceID = 7600")))
        Sql("DELETE FROM AlarmProfiles WHERE AlarmProfileID IN (7600, 7650)")
    End Sub

    <Fact>
    Public Sub NodeStatusShowsLoRaIds()
        Web7.Node(7001, "plain7001", "C", 10, 50, "Analog", "TALVITRA") : Web7.Reading(7001, 1, battery:=50)
        Web7.Node(7008, "lora7008", "C", 10, 50, "LoRa Humidity", "TALVITRA") : Web7.Reading(7008, 1, battery:=40)
        Dim page = W.Get("007/nodeStatus.aspx")
        Const grid = "ctl00_ContentPlaceHolder1_GridGroupingControl_Status"
        Assert.Equal("|7001", Web7.Row(page, grid, 1, "plain7001")(0))
        Assert.Equal({"|3/1/96/0/3/0", "|lora7008", "|40"}, Web7.Row(page, grid, 1, "lora7008").Take(4).Where(Function(c, i) i <> 2).ToArray())
    End Sub

    <Fact>
    Public Sub SiteSettingsSaveSiteRecipientsCategoriesColumnsAndShowTheArchive()
        Dim old = Sql("SELECT CONCAT(SiteName, '|', SMTPServer, '|', SMTPPort, '|', Modem_PhoneNum) FROM SiteSettings").ToString().Split("|"c)
        Sql("DELETE FROM CategoryData WHERE Data LIKE '%7007'")
        Sql("INSERT INTO CategoryData (TypeID, Data) VALUES (3, 'Used7007')")
        Sql("INSERT INTO DeviceInfo (DeviceID, Name, MfrID) SELECT 7500, 'dev7500', MIN(ID) FROM CategoryData WHERE Data = 'Used7007'")
        Using arch As New Data.SqlClient.SqlConnection("Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData_Arch;User ID=sa;Password=sa")
            arch.Open()
            Dim cmd = New Data.SqlClient.SqlCommand("DELETE FROM Readings WHERE NodeID = 7001; INSERT INTO Readings (Timestamp, NodeID, Data) VALUES ('1990-01-02 03:04:05', 7001, 1)", arch)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "DELETE FROM Readings WHERE NodeID = 7001"
            Try
                Sql("UPDATE SiteSettings SET Modem_PhoneNum = @p0", ";TALVITRA/WTR;WSTM")
                Dim page = W.Get("SiteSettings.aspx")
                Assert.Contains("href=""Graph.aspx?DataType=TALVITRAData_Arch"">Graph History<", page)
                Assert.Contains("Archived data available from <br/>01/02/1990 03:04:05 - ", page)
                page = W.PostBack("SiteSettings.aspx", page, Change(P & "SiteName_TextBox", "Site 7007", P & "SMTPPort_TextBox", "2526", P & "Update_Button", "Update"))
                Assert.Equal("Site 7007|2526", Sql("SELECT CONCAT(SiteName, '|', SMTPPort) FROM SiteSettings"))

                page = W.PostBack("SiteSettings.aspx", page, Change(P & "Name_TextBox", "R7007", P & "Email_TextBox", "a7007@example.com", P & "AddButton", "Add"))
                page = W.PostBack("SiteSettings.aspx", page, Change(P & "Name_TextBox", "R7007", P & "Email_TextBox", "b7007@example.com", P & "AddButton", "Add"))
                Assert.Equal("|b7007@example.com", Web7.Row(page, "ctl00_ContentPlaceHolder1_GridGroupingControl_SiteSettings", 1, "R7007")(0))
                page = W.PostBack("SiteSettings.aspx", page, Change(P & "Name_TextBox", "R7007", P & "Delete_Button", "Delete"))
                Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM SMSRecipients WHERE Description = 'R7007'")))

                page = W.PostBack("SiteSettings.aspx", page, Change("__EVENTTARGET", P & "WSTMCatType_DropDownList", P & "WSTMCatType_DropDownList", "3"))
                page = W.PostBack("SiteSettings.aspx", page, Change(P & "WSTMCategoryName_TextBox", "Mfr7007", P & "WSTMAdd_Button", "Add"))
                Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM CategoryData WHERE TypeID = 3 AND Data = 'Mfr7007'")))
                page = W.PostBack("SiteSettings.aspx", W.Get("SiteSettings.aspx"), Change("__EVENTTARGET", P & "WSTMCatType_DropDownList", P & "WSTMCatType_DropDownList", "3"))
                page = W.PostBack("SiteSettings.aspx", page, Change(P & "WSTMCatName_ListBox", "Mfr7007", P & "WSTMRemove_Button", "Remove"))
                Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM CategoryData WHERE Data = 'Mfr7007'")))
                page = W.PostBack("SiteSettings.aspx", page, Change(P & "WSTMCatName_ListBox", "Used7007", P & "WSTMRemove_Button", "Remove"))
                Assert.Equal("Cannot remove this Category-Used7007, because Category is used by a Device.", Web7.Text(page, "Info_Label"))
                Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM CategoryData WHERE Data = 'Used7007'")))

                Dim r = W.Post("SiteSettings.aspx", page, Change(P & "WSTMReadings_CheckBoxList$2", Nothing, P & "UpdateWSTMReadings_Button", "Update"))
                Assert.Contains("Name=Hide", String.Join(";", r.Headers.GetValues("Set-Cookie")))
                page = W.Get("SiteSettings.aspx")
                Assert.DoesNotMatch("<input id=""[^""]*CheckBoxList_2"" type=""checkbox""[^>]*checked", page)
                Assert.Matches("<input id=""[^""]*CheckBoxList_0"" type=""checkbox""[^>]*checked", page)
            Finally
                Sql("UPDATE SiteSettings SET SiteName = @p0, SMTPServer = @p1, SMTPPort = @p2, Modem_PhoneNum = @p3", old(0), old(1), CInt(old(2)), old(3))
                Sql("DELETE FROM SMSRecipients WHERE Description = 'R7007'")
                Sql("DELETE FROM DeviceInfo WHERE DeviceID = 7500")
                Sql("DELETE FROM CategoryData WHERE Data LIKE '%7007'")
                cmd.ExecuteNonQuery()
            End Try
        End Using
    End Sub
End Class
