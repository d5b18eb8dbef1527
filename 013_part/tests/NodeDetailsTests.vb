Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports Xunit

' Jobs of the node editor NodeDetails (013) over HTTP, as NodeConfig's Add/Edit popup opens it; rows checked in
' the database. NodeIDs 13000-13999 and the ids the LoRa encodings give; WSTM device 213 (ids must be 1-255).
<Collection("site")>
Public Class NodeDetailsTests
    Private ReadOnly client As HttpClient = Site.NewClient()
    Private Const LoRaIds As String = "78536,17352,17353,17354,17355,17356,17357,17358,4250056"

    Public Sub New()
        Site.Login(client, "Talvitra1")
        CleanUp()
    End Sub

    Private Shared Sub CleanUp()
        Sql("DELETE FROM NodeSettings WHERE (NodeID BETWEEN 13000 AND 13999) OR NodeID IN (" & LoRaIds & ") OR DeviceID = 213")
        Sql("DELETE FROM WTRReadings WHERE NodeID = 213")
        Sql("DELETE FROM DeviceInfo WHERE DeviceID = 213")
        Sql("DELETE FROM AlarmProfiles WHERE Name = 'Profile 213'")
    End Sub

    ''' <summary>Opens the page, makes the AutoPostBack changes in order, then clicks the button.</summary>
    Private Function Save(query As String, fields As Dictionary(Of String, String), button As String, ParamArray steps() As String) As String
        Dim url = Site.Url & "NodeDetails.aspx?" & query
        Dim page = client.GetStringAsync(url).Result
        For i = 0 To steps.Length - 1 Step 2
            page = Site.PostBack(client, url, page, Change(steps(i), steps(i + 1)), target:=If(steps(i) = "NodeType", steps(i + 1), steps(i)))
        Next
        Return Site.PostBack(client, url, page, fields, button)
    End Function

    <Fact>
    Public Sub AddsTalvitraNodesPlainAndLoRaInEachMode()
        Process.Start("rm", "-f '" & Site.Folder & "/c:\\WGRlog\\CypressOPCTagInfo.csv'").WaitForExit()
        Dim page = Save("NodeID=13001&DeviceDetail=TALVITRA", Change("NameTextBox", "Plain 13001", "Unit_TextBox", "F", "Max_TextBox", "300", "LCL_TextBox", "50", "UCL_TextBox", "212"), "Update_Button")
        Assert.Contains("window.opener.location.href = window.opener.location.href", page)
        Dim row = TestDb.Row("SELECT * FROM NodeSettings WHERE NodeID = 13001")
        Assert.Equal("F", row("Units")) : Assert.Equal(10.0, CDbl(row("LCL"))) : Assert.Equal(100.0, CDbl(row("UCL")))
        Assert.Equal(300.0, CDbl(row("MaxValue"))) : Assert.Equal("TALVITRA", row("DeviceType"))
        ' The OPC tag file is written (its Windows name is one file name in the working folder under Mono).
        Assert.Contains(Path.Combine(Site.Folder, "c:\\WGRlog\\CypressOPCTagInfo.csv"), Directory.GetFiles(Site.Folder))

        Save("NodeID=&DeviceDetail=TALVITRA", Change("NodeIDTextBox", "200", "Channel_TextBox", "0", "Port_TextBox", "1", "GroupID_TextBox", "50", "Unit_TextBox", "psi"), "Update_Button", "LoRaCheckBox", "on")
        row = TestDb.Row("SELECT * FROM NodeSettings WHERE NodeID = 78536")
        Assert.Equal("LoRa NodeID 0/1/50/200", row("Description")) : Assert.Equal("LoRa, Valve", row("NodeDetail"))

        Save("DeviceDetail=TALVITRA", Change("NodeIDTextBox", "200", "Channel_TextBox", "3", "Port_TextBox", "2", "Unit_TextBox", "C", "LCL_TextBox", "20", "UCL_TextBox", "80",
             "LCL_Second_TextBox", "5", "UCL_Second_TextBox", "30", "AlarmCtrlLimit_TextBox", "2", "AlarmCtrlLimit_Second_TextBox", "3"), "Update_Button",
             "LoRaCheckBox", "on", "LoRaMode_DropDown", "ANT", "LoRaHumidityCheckBox", "on")
        row = TestDb.Row("SELECT * FROM NodeSettings WHERE NodeID = 17352")
        Assert.Equal("LoRa, Mode_Standalone, Humidity", row("NodeDetail"))
        Assert.Equal((50 << 8) + 20, CInt(row("LCL"))) : Assert.Equal((300 << 8) + 80, CInt(row("UCL")))
        Assert.Equal((3 << 16) + 2, CInt(row("Excursion_Limit")))

        Save("DeviceDetail=TALVITRA", Change("NodeIDTextBox", "200", "Channel_TextBox", "1", "Port_TextBox", "2", "SubChannel_TextBox", "3", "SubID_TextBox", "1", "Unit_TextBox", "psi"), "Update_Button",
             "LoRaCheckBox", "on", "LoRaMode_DropDown", "SOURCE")
        Assert.Equal("LoRa NodeID 1/2/200/1/3/1", Sql("SELECT Description FROM NodeSettings WHERE NodeID = 4250056"))

        Assert.Contains("Invalid NodeID - 0", client.GetStringAsync(Site.Url & "NodeDetails.aspx?NodeID=0&DeviceDetail=TALVITRA&UPDATE=True").Result)
        Assert.Equal("The Node ID must be 0 - 255 for LoRa device.", Site.Message(
            Save("DeviceDetail=TALVITRA", Change("NodeIDTextBox", "13005", "Channel_TextBox", "0", "Port_TextBox", "1", "GroupID_TextBox", "1"), "Update_Button", "LoRaCheckBox", "on")))
        CleanUp()
    End Sub

    <Fact>
    Public Sub EditsANodeAndNextLoadsTheFollowingOne()
        For Each id In {13003, 13004}
            Sql("INSERT INTO NodeSettings (NodeID, Description, SampleRateSec, Units, MinValue, MaxValue, LCL, UCL, SMSAlarm, Excursion_Limit, DeviceID, Precision, NodeDetail, NodeConfigDetail, DeviceType, DeviceDetail) " &
                     "VALUES (@p0, @p1, 600, 'psi', 0, 100, 10, 70, 0, 0, @p0, -1, '', '', 'TALVITRA', 'TALVITRA')", id, "Edit " & id)
        Next
        Dim url = Site.Url & "NodeDetails.aspx?NodeID=13003&DeviceDetail=TALVITRA&UPDATE=True"
        Dim page = client.GetStringAsync(url).Result
        Assert.Equal("Edit 13003", Fields(page)("NameTextBox"))
        Assert.Equal("70", Fields(page)("UCL_TextBox"))
        Site.PostBack(client, url, page, Change("NameTextBox", "Edited 13003", "UCL_TextBox", "75"), "Update_Button")
        Dim row = TestDb.Row("SELECT * FROM NodeSettings WHERE NodeID = 13003")
        Assert.Equal("Edited 13003", row("Description")) : Assert.Equal(75.0, CDbl(row("UCL")))

        page = Site.PostBack(client, url, client.GetStringAsync(url).Result, New Dictionary(Of String, String), "Next_Button")
        Assert.Equal("13004", Fields(page)("NodeIDTextBox"))
        Assert.Equal("Edit 13004", Fields(page)("NameTextBox"))
        CleanUp()
    End Sub

    <Fact>
    Public Sub SavesWtrNodesByTypeAndUpsNodesWithOffset()
        Dim wtr = {"NodeType", "WTR_RadioButton", "LoRaCheckBox", "on", "LoRaMode_DropDown", "ANT"}
        Dim types = {"5", "10", "20", "4", "Thermistor"}
        Dim kinds = {"WTR_5V", "WTR_10V", "WTR_20mA", "WTR_OPT1-2", "WTR_Thermistor"}
        For i = 0 To types.Length - 1
            Save("DeviceDetail=WTR", Change("NodeIDTextBox", CStr(201 + i), "Channel_TextBox", "3", "Port_TextBox", "2", "SubChannel_TextBox", "0", "SubID_TextBox", "0",
                 "Unit_TextBox", "psi", "WTRType_DropDownList", types(i)), "Update_Button", wtr)
            Dim row = TestDb.Row("SELECT * FROM NodeSettings WHERE NodeID = @p0", 17353 + i)
            Assert.Equal(kinds(i), row("DeviceType")) : Assert.Equal("WTR", row("DeviceDetail"))
        Next
        Assert.Equal(-148.0, CDbl(Sql("SELECT MinValue FROM NodeSettings WHERE NodeID = 17357")))

        ' K thermocouple with a one-point gain: measured 100 °C, desired 110 °C, cold junction 25 °C.
        Save("DeviceDetail=WTR", Change("NodeIDTextBox", "206", "Channel_TextBox", "3", "Port_TextBox", "2", "SubChannel_TextBox", "0", "SubID_TextBox", "0", "Unit_TextBox", "C",
             "VOffset_TextBox", "100", "POffset_TextBox", "110", "ColdJunction_TextBox", "25"), "Update_Button",
             wtr.Concat({"WTRType_DropDownList", "K", "Offset_CheckBox", "on"}).ToArray())
        Dim detail = CStr(Sql("SELECT NodeConfigDetail FROM NodeSettings WHERE NodeID = 17358"))
        Assert.EndsWith("WTRTYPE=K,", detail)
        Assert.InRange(CDbl(detail.Split(","c)(0).Split("="c)(1)), 1.12, 1.15)

        Save("DeviceDetail=UPS", Change("NodeIDTextBox", "13020", "Unit_TextBox", "V", "UPSMax_TextBox", "15", "UPSGain_TextBox", "2", "UPSOffset_TextBox", "0.5"), "Update_Button", "UPSOffset_CheckBox", "on")
        Dim ups = TestDb.Row("SELECT * FROM NodeSettings WHERE NodeID = 13020")
        Assert.Equal("2", ups("NodeDetail")) : Assert.Equal("0.5", ups("NodeConfigDetail")) : Assert.Equal(15.0, CDbl(ups("MaxValue")))
        Assert.Equal("UPS", ups("DeviceDetail"))
        Save("DeviceDetail=WBC", Change("NodeIDTextBox", "13021", "Unit_TextBox", "A", "WBC_CheckBox", "on"), "Update_Button")
        Assert.Equal("WBC", Sql("SELECT DeviceDetail FROM NodeSettings WHERE NodeID = 13021"))
        CleanUp()
    End Sub

    <Fact>
    Public Sub SavesAWstmDeviceAndItsAlarmProfiles()
        Dim limits = Change("WSTMInletMinGoodTemp_TextBox", "100", "WSTMInletMaxOOSTemp_TextBox", "50", "WSTMOutletMaxLeakingTemp_TextBox", "150",
                            "WSTMOutletMaxGoodTemp_TextBox", "90", "WSTMOutletMaxOOSTemp_TextBox", "40",
                            "WSTMDeviceID_TextBox", "213", "WSTMName_TextBox", "Trap 213", "WSTMPressure_TextBox", "10")
        Dim url = Site.Url & "NodeDetails.aspx?DeviceDetail=WSTM"
        Dim page = client.GetStringAsync(url).Result
        Assert.Contains(">Default Profile</option>", page)
        Assert.Contains(">Unknown</option>", page)
        page = Site.PostBack(client, url, page, New Dictionary(Of String, String), "WSTMAlarmProfileEdit_Button")
        page = Site.PostBack(client, url, page, limits, "WSTMOK_Button")
        Assert.Equal(3, CInt(Sql("SELECT COUNT(*) FROM NodeSettings WHERE DeviceID = 213 AND DeviceDetail = 'WSTM'")))
        Assert.Equal("Trap 213", Sql("SELECT Name FROM DeviceInfo WHERE DeviceID = 213"))

        url = Site.Url & "NodeDetails.aspx?NodeID=213&DeviceDetail=WSTM&UPDATE=True"
        page = Site.PostBack(client, url, client.GetStringAsync(url).Result, New Dictionary(Of String, String), "WSTMAlarmProfileEdit_Button")
        page = Site.PostBack(client, url, page, Change("WSTMUnit_DropDownList", "F"), target:="WSTMUnit_DropDownList")
        Assert.Equal("212", Fields(page)("WSTMInletMinGoodTemp_TextBox"))
        page = Site.PostBack(client, url, page, Change("WSTMUnit_DropDownList", "C"), target:="WSTMUnit_DropDownList")
        Assert.Equal("100", Fields(page)("WSTMInletMinGoodTemp_TextBox"))
        Assert.Equal("Default Profile cannot be deleted.", Site.Message(Site.PostBack(client, url, page, New Dictionary(Of String, String), "WSTMAlarmProfileDelete_Button")))

        page = Site.PostBack(client, url, client.GetStringAsync(url).Result, New Dictionary(Of String, String), "WSTMAlarmProfileNew_Button")
        Site.PostBack(client, url, page, Change("WSTMProfileName_TextBox", "Profile 213", "WSTMInletMinGoodTemp_TextBox", "110"), "WSTMOK_Button")
        Dim profile = Sql("SELECT AlarmProfileID FROM AlarmProfiles WHERE Name = 'Profile 213'")
        Assert.Equal(profile, Sql("SELECT AlarmProfileID FROM DeviceInfo WHERE DeviceID = 213"))
        Site.PostBack(client, url, client.GetStringAsync(url).Result, New Dictionary(Of String, String), "WSTMAlarmProfileDelete_Button")
        Assert.Null(Sql("SELECT AlarmProfileID FROM AlarmProfiles WHERE Name = 'Profile 213'"))
        Assert.Equal(1, CInt(Sql("SELECT AlarmProfileID FROM DeviceInfo WHERE DeviceID = 213")))

        Sql("INSERT INTO WTRReadings (NodeID, Timestamp, Reading1, Reading2, Reading3) VALUES (213, @p0, 101.5, 91.25, 22)", DateTime.Now.AddSeconds(-5))
        page = Site.PostBack(client, url, client.GetStringAsync(url).Result, Change("OnePointCal_CheckBox", "on"), target:="OnePointCal_CheckBox")
        Assert.Equal("101.5", Fields(page)("InletCurrentVal_TextBox"))
        Assert.Equal("91.25", Fields(page)("OutletCurrentVal_TextBox"))
        CleanUp()
    End Sub

    <Fact>
    Public Sub HumidityLimitsPackInFahrenheitAndTheGainNeedsDistanceFromTheColdJunction()
        ' Humidity limits are clamped to 0-100; temperatures in °F become tenths of °C in the upper bits.
        Save("DeviceDetail=TALVITRA", Change("NodeIDTextBox", "200", "Channel_TextBox", "3", "Port_TextBox", "2", "Unit_TextBox", "F", "LCL_TextBox", "120", "UCL_TextBox", "-5",
             "LCL_Second_TextBox", "41", "UCL_Second_TextBox", "86"), "Update_Button", "LoRaCheckBox", "on", "LoRaMode_DropDown", "ANT", "LoRaHumidityCheckBox", "on")
        Dim row = TestDb.Row("SELECT * FROM NodeSettings WHERE NodeID = 17352")
        Assert.Equal((50 << 8) + 100, CInt(row("LCL"))) : Assert.Equal(300 << 8, CInt(row("UCL")))

        Dim page = Save("DeviceDetail=WTR", Change("NodeIDTextBox", "206", "Channel_TextBox", "3", "Port_TextBox", "2", "SubChannel_TextBox", "0", "SubID_TextBox", "0", "Unit_TextBox", "C",
             "VOffset_TextBox", "30", "POffset_TextBox", "110", "ColdJunction_TextBox", "25"), "Update_Button",
             "NodeType", "WTR_RadioButton", "LoRaCheckBox", "on", "LoRaMode_DropDown", "ANT", "WTRType_DropDownList", "K", "Offset_CheckBox", "on")
        Assert.StartsWith("Difference between Measured and Cold junction", Site.Message(page))
        Assert.StartsWith("GC=1,", CStr(Sql("SELECT NodeConfigDetail FROM NodeSettings WHERE NodeID = 17358")))
        CleanUp()
    End Sub
End Class
