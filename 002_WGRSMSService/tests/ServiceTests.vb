Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports Xunit
Imports Svc = WGRSMSService

' The jobs run as the service's timer runs them (WGRSMSService.ExecuteTask: Initialize, then OnTimedEvent)
' against the SQL Server stand-in, the SMTP sink (127.0.0.1:2525) and the TALVITRA web-service stand-in
' (127.0.0.1:8090), which are started here when they don't answer. Rows use NodeIDs 2100-2199.
Public Class ServiceTests
    Implements IDisposable

    Const MailDir As String = "/tmp/lora-suite/mail"
    Const CommandsFile As String = "/tmp/lora-suite/talvitra-commands.txt"
    ReadOnly LogFile As String = Path.Combine(Environment.CurrentDirectory, "C:", "WGRlog", "WGRSMSService_Log.txt")
    ReadOnly Started As DateTime = DateTime.UtcNow.AddSeconds(-1)

    Public Sub New()
        Dim root = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs", "smtp-sink"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        StartIfSilent(2525, Path.Combine(root, "stubs", "smtp-sink", "smtp_sink.py"), MailDir)
        StartIfSilent(8090, Path.Combine(root, "stubs", "talvitra-webservice", "talvitra_ws.py"), CommandsFile)
        Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
        File.WriteAllText(CommandsFile, "")
        Cleanup()
        Sql("UPDATE SiteSettings SET SMTPServer = '127.0.0.1', SMTPPort = 2525, SMTPUserID = NULL")
        Sql("INSERT INTO SMSRecipients (Description, Email, Phonenum) VALUES ('002 test', 'a2100@example.test', '+15550002100'), ('002 test', 'b2100@example.test', '+15550002101')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cleanup()
    End Sub

    Private Sub Cleanup()
        Sql("DELETE FROM Readings WHERE NodeID BETWEEN 2100 AND 2199")
        Sql("DELETE FROM WTRReadings WHERE NodeID BETWEEN 2100 AND 2199")
        Sql("DELETE FROM NodeSettings WHERE NodeID BETWEEN 2100 AND 2199")
        Sql("DELETE FROM DeviceInfo WHERE DeviceID BETWEEN 2100 AND 2199")
        Sql("DELETE FROM AlarmProfiles WHERE AlarmProfileID BETWEEN 2100 AND 2199")
        Sql("DELETE FROM SMSRecipients WHERE Description = '002 test'")
    End Sub

    Private Shared Sub StartIfSilent(port As Integer, script As String, arg As String)
        Try
            Using c As New TcpClient("127.0.0.1", port)
            End Using
        Catch ex As SocketException
            Process.Start(New ProcessStartInfo("sh", "-c ""python3 '" & script & "' " & arg & " " & port & " >/dev/null 2>&1 &""") With {.UseShellExecute = False}).WaitForExit()
            Threading.Thread.Sleep(1500)
        End Try
    End Sub

    ' NodeSettings row: id, description, units, LCL, UCL, excursion limit, DeviceID, NodeDetail, DeviceType, DeviceDetail
    Private Shared Sub Node(id As Integer, desc As String, units As String, lcl As Double, ucl As Double, limit As Integer,
                            deviceId As Object, detail As String, type As String, deviceDetail As String)
        Sql("INSERT INTO NodeSettings (NodeID, Description, Units, MinValue, MaxValue, LCL, UCL, SMSAlarm, Excursion_Limit, DeviceID, NodeDetail, DeviceType, DeviceDetail) " &
            "VALUES (@p0, @p1, @p2, -100, 100, @p3, @p4, 1, @p5, @p6, @p7, @p8, @p9)", id, desc, units, lcl, ucl, limit, deviceId, detail, type, deviceDetail)
    End Sub

    ' Mails the sink kept since the test began for the test recipients whose text holds the words given
    Private Function Mails(ParamArray words() As String) As Integer
        Return Directory.GetFiles(MailDir).Where(Function(f) File.GetLastWriteTimeUtc(f) >= Started).Select(Function(f) File.ReadAllText(f)).
            Count(Function(m) (m.Contains("a2100@example.test") OrElse m.Contains("b2100@example.test")) AndAlso words.All(Function(w) m.Contains(w)))
    End Function

    <Fact>
    Public Sub SingleChannelReadingsOutOfLimitsMailEachRecipientAndStoreTheTrip()
        Node(2101, "Cold room 2101", "C", -25, 5, 1, DBNull.Value, "Temperature", "TALVITRA", "TALVITRA")
        Dim service As New Svc.WGRSMSService
        Sql("INSERT INTO Readings VALUES (getdate(), 2101, 10)")
        service.ExecuteTask()
        Assert.Equal(2, Mails("Cold room 2101", "10.0C exceeds upper limit of 5.0"))
        Sql("INSERT INTO Readings VALUES (getdate(), 2101, -30)")
        service.ExecuteTask()
        Assert.Equal(2, Mails("Cold room 2101", "-30.0C is below lower limit of -25.0"))
        Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM NodeSettings WHERE NodeID = 2101 AND UCL_Tripped = 1 AND LCL_Tripped = 1")))
        ' The stored trip holds for a service that loads the node afresh: a reading back in range and
        ' another one above the limit bring no new mail.
        Sql("INSERT INTO Readings VALUES (getdate(), 2101, 0)")
        Sql("INSERT INTO Readings VALUES (DATEADD(second, 1, getdate()), 2101, 12)")
        Call New Svc.WGRSMSService().ExecuteTask()
        Assert.Equal(2, Mails("Cold room 2101", "exceeds upper limit"))
    End Sub

    <Fact>
    Public Sub AReadingBetweenTwoMillisecondsCountsOnce()
        ' excursion limit 2: the reading stored at .98667 s (datetime keeps 1/300 s) must not be read again by the next pass
        Node(2160, "Store 2160", "C", -25, 5, 2, DBNull.Value, "Temperature", "TALVITRA", "TALVITRA")
        Dim now = CDate(Sql("SELECT getdate()"))
        Sql("INSERT INTO Readings VALUES (@p0, 2160, 10)", now.Date.AddSeconds(Math.Floor(now.TimeOfDay.TotalSeconds) - 1).AddTicks(9866667))
        Dim service As New Svc.WGRSMSService
        service.ExecuteTask()
        service.ExecuteTask()
        Assert.Equal(0, Mails("Store 2160"))
        Sql("INSERT INTO Readings VALUES (getdate(), 2160, 10)")
        service.ExecuteTask()
        Assert.Equal(2, Mails("Store 2160", "10.0C exceeds upper limit of 5.0"))
    End Sub

    <Fact>
    Public Sub MultiChannelDevicesOutOfLimitsMailTheirAlarm()
        For i = 0 To 3   ' freezer: low/high stage current, temperature (Reading3), door
            Node(2110 + i, "Freezer 2110", "C", If(i = 2, -40, -1), If(i = 2, -10, 10), 1, 2110, If(i = 3, "BINARY-O/C", "WTR"), "WTR", "WFM")
        Next
        For i = 0 To 2   ' UPS: voltage, temperature, resistance
            Node(2120 + i, "UPS 2120", "V", 10, 100, 1, 2120, "UPS", "UPS", "UPS")
        Next
        Node(2130, "Trap 2130", "F", 0, 400, 1, 2130, "WSTM", "WSTM", "WSTM")
        Sql("INSERT INTO AlarmProfiles (AlarmProfileID, Name, AlarmEnabled, ExcursionLimit, InletMinGoodTemp, InletMaxOSTemp, OutletMaxLeakingTemp, OutletMaxGoodTemp, OutletMaxOSTemp) VALUES (2130, '002 test', 1, 1, 100, 40, 90, 80, 40)")
        Sql("INSERT INTO DeviceInfo (DeviceID, Name, AlarmProfileID) VALUES (2130, 'Steam trap 2130', 2130)")
        Sql("INSERT INTO WTRReadings (NodeID, Timestamp, Reading1, Reading2, Reading3, Reading4) VALUES (2110, getdate(), 5, 5, -5, 0), (2120, getdate(), 9, 25, 50, NULL), (2130, getdate(), 120, 95, 20, NULL)")
        Call New Svc.WGRSMSService().ExecuteTask()
        Assert.Equal(2, Mails("Freezer 2110-Temperature", "-5 C Exceeds Upper limit of -10.0"))
        Assert.Equal(2, Mails("UPS 2120-Voltage", "9 V below Lower limit of 10.0"))
        Assert.Equal(2, Mails("Steam trap 2130", "Blow Through"))
    End Sub

    <Fact>
    Public Sub RemoteCommandsAreAnsweredAndClearedAndAnUnknownNodeStopsNoAlarm()
        Node(2140, "Lab 2140", "C", -25, 5, 1, DBNull.Value, "Temperature", "TALVITRA", "TALVITRA")
        Node(2141, "Lab 2141", "C", -25, 5, 1, DBNull.Value, "Temperature", "TALVITRA", "TALVITRA")
        Sql("UPDATE NodeSettings SET UCL_Tripped = 1 WHERE NodeID = 2140")
        Sql("INSERT INTO Readings VALUES (DATEADD(hour, -1, getdate()), 2140, 1.5)")
        Dim site = CStr(Registry.LocalMachine.OpenSubKey("Software\Cypress").GetValue("SiteID"))
        File.WriteAllLines(CommandsFile, {"TR?+1555,2140", "AS?+1555,2140", "AD?+1555,2140", "AR?+1555,2140", "TR?+1555,2999", "?+1555"}.
            Select(Function(c) site & vbTab & "K?" & c))
        Sql("INSERT INTO Readings VALUES (getdate(), 2141, 10)")
        Call New Svc.WGRSMSService().ExecuteTask()
        Assert.Equal({site & vbTab & "K?TR?+1555,2999"}, File.ReadAllLines(CommandsFile))
        Dim log = File.ReadAllText(LogFile)
        Assert.Contains("Lab 2140:" & vbCrLf & "1.5C", log)
        Assert.Contains("Alarm Status Lab 2140(2140)", log)
        Assert.Contains("K ?AR?S,N Alrm Reset", log)
        Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM NodeSettings WHERE NodeID = 2140 AND (SMSAlarm = 1 OR UCL_Tripped = 1)")))
        Assert.Equal(2, Mails("Lab 2141", "10.0C exceeds upper limit of 5.0"))
    End Sub

    <Fact>
    Public Sub PackedHumidityAndTemperatureLimitsDecode()
        ' UCL 25.0 C / 60 %, LCL -10.0 C / 20 %, excursion limits 10 (humidity) and 5 (temperature)
        Dim info As New Svc.NodeInfoClass
        info.NodeList.Add(2150, New Svc.NodeInfoClass.NodeStructure With {.UCL = &HFA3C, .LCL = &HFF9C14, .Units = "C", .Excursion_Limit = &H5000A})
        Assert.Equal({60.0, 25.0, 20.0, -10.0}, {info.UCL_Humidity(2150), info.UCL_Temperature(2150), info.LCL_Humidity(2150), info.LCL_Temperature(2150)})
        Assert.Equal({10, 5}, {info.Excursion_Limit_Humidity(2150), info.Excursion_Limit_Temerature(2150)})
        info.Units(2150) = "F"
        Assert.Equal({77.0, 14.0}, {info.UCL_Temperature(2150), info.LCL_Temperature(2150)})
    End Sub

    <Fact>
    Public Sub AnAlarmNeedsExcursionLimitReadingsInARow()
        Dim info As New Svc.NodeInfoClass
        info.NodeList.Add(2151, New Svc.NodeInfoClass.NodeStructure With {.Description = "Probe", .Units = "C", .UCL = 5, .LCL = -5,
                                                                        .SMS_Enabled = True, .Excursion_Limit = 3, .NodeActive = True, .NodeDetail = "Temperature"})
        Dim check As New Svc.AlarmProcessorClass, site As New Svc.SiteSettingsClass
        Dim high As New Svc.NodeInfoClass.NodeData With {.NodeID = 2151, .Reading = 9, .UCLAlarm = True}
        Dim inRange As New Svc.NodeInfoClass.NodeData With {.NodeID = 2151, .Reading = 0}
        For Each reading In {high, high, inRange, high, high}
            Assert.Equal("", check.CheckExceedance(reading, info, Nothing, site))
        Next
        Assert.Equal("ALARM: Node 2,151 Probe" & vbCrLf & "9.0C exceeds upper limit of 5.0", check.CheckExceedance(high, info, Nothing, site))
        Assert.True(info.UCL_Tripped(2151))
        Assert.Equal("", check.CheckExceedance(high, info, Nothing, site))
        ' A humidity/temperature node: 70 % at 20.0 C against a humidity limit of 60 % and an excursion limit of 2
        info.NodeList.Add(2152, New Svc.NodeInfoClass.NodeStructure With {.Description = "Room", .Units = "C", .UCL = &HFA3C, .LCL = &HFF9C14,
                                                                        .SMS_Enabled = True, .Excursion_Limit = &H20002, .NodeActive = True, .NodeDetail = "LoRa, Humidity"})
        Dim humid As New Svc.NodeInfoClass.NodeData With {.NodeID = 2152, .Reading = (200 << 8) + 70}
        Assert.Equal("", check.CheckHTExceedance(humid, info, Nothing, site))
        Assert.Contains("70% exceeds upper limit of 60", check.CheckHTExceedance(humid, info, Nothing, site))
    End Sub

    <Fact>
    Public Sub AReloadKeepsEachNodesExcursionCountAndAReadingSinceSomeHoursIsFoundUnderADayFirstCulture()
        Node(2170, "Room 2170", "C", -25, 5, 3, DBNull.Value, "Temperature", "TALVITRA", "TALVITRA")
        Node(2171, "Room 2171", "C", -25, 5, 3, DBNull.Value, "Temperature", "TALVITRA", "TALVITRA")
        Dim info As New Svc.NodeInfoClass
        info.LoadNodeSettings()
        info.Excursion_Counter(2170) = 2
        info.UCL_Tripped(2171) = True   ' a trip clears ReadDB, so the next load reads every node again
        info.LoadNodeSettings()
        Assert.Equal({2, 0}, {info.Excursion_Counter(2170), info.Excursion_Counter(2171)})
        ' A reading 5 hours back and one 1 hour back: the last 2 hours hold only the second
        Sql("INSERT INTO Readings VALUES (DATEADD(hour, -5, getdate()), 2170, 9.5), (DATEADD(hour, -1, getdate()), 2170, 3.5)")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Assert.StartsWith("TALVITRA - Room 2170:" & vbCrLf & "3.5C, ", info.GetReadings(2170, 2))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
