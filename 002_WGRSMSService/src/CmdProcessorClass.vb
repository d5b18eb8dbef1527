Imports TextLogger
Imports System.Text
Imports System.Diagnostics

''' <summary>
''' Turns the text of an incoming SMS into a reply string and, for some commands, changes node alarm
''' state or restarts the host. ComposeResponse is the entry point: it calls ParseCmd to get a
''' command code, a NodeID and a duration, then looks up the node's description, detail, device type
''' and channel count through the supplied NodeInfoClass. It picks a WTR, UPS or plain branch for
''' each command, and the reply is built in one StringBuilder. The RB and RS commands instead start
''' a batch file through RestartServer or RestartService and wait for it to finish.
''' </summary>
Public Class CmdProcessorClass

    'This represents the delimiter between command and node number. All commands starts with ? chr
    Private Const CmdChar As String = "?"      'This is the command character that espresses that a command is embedded in the SMS Payload
    Private Const ArgDelimiter As String = ","


    'the following is the general syntax for a command
    Private Const command_syntax1 As String = "[?][?]?"
    Private Const command_syntax2 As String = "[?][A-Za-z][A-Za-z][?]*"

    ''' <summary>
    ''' Result of ParseCmd; since valid starts False, only a completed parse marks a command usable,
    ''' and duration stays 0 unless a second argument is given.
    ''' </summary>
    Private Structure UserCmdStructure
        Dim CmdString As String
        Dim NodeID As Integer
        Dim duration As Integer
        Dim valid As Boolean
    End Structure

    Private Const argument_pattern1 As String = "#*"
    Private Const argument_pattern2 As String = "#*,#*"


    ''' <summary>
    ''' Two-letter codes compared against the uppercased piece 1 of the payload, so "?ar?5" and
    ''' "?AR?5" select the same case.
    ''' </summary>
    Private Const alarm_reset_cmd As String = "AR"
    Private Const alarm_status_cmd As String = "AS"
    Private Const alarm_enable_cmd As String = "AE"
    Private Const alarm_disable_cmd As String = "AD"
    Private Const transmit_reading_cmd As String = "TR"
    Private Const transmit_history_cmd As String = "TH"
    Private Const SMS_help_cmd As String = "?"
    Private Const Reboot_Server_cmd As String = "RB"
    Private Const Restart_Service_cmd As String = "RS"

    Private Const MODULE_NAME As String = "CmdProcessorClass"

    Public Function ComposeResponse(ByVal SMSPayload As String, ByRef nodeinfo As NodeInfoClass, ByRef SiteSettings As SiteSettingsClass) As String
        'main method for for processing the SMS Command
        _logData.Log("Enter ComposeResponse()", MODULE_NAME, clsLog._logLevelType.INFO)
        Dim ParsedResult As UserCmdStructure
        ParsedResult = ParseCmd(SMSPayload)
        Dim sb As New StringBuilder()
        If ParsedResult.valid Then
            ' The help command skips the node description, giving e.g. "(0)", because a help
            ' request carries no NodeID and it keeps its default of 0.
            Dim nodedescStr As String = If(ParsedResult.CmdString = SMS_help_cmd, "", nodeinfo.Description(ParsedResult.NodeID)) & "(" & ParsedResult.NodeID & ")"
            Dim condition As String = ""
            Dim location As String = ""
            Dim sitenodeStr As String = SiteSettings.SiteName & "(" & ParsedResult.NodeID & ")"
            Dim detail As String = If(ParsedResult.CmdString = SMS_help_cmd, "", nodeinfo.NodeDetail(ParsedResult.NodeID))
            Dim DeviceType As String = If(ParsedResult.CmdString = SMS_help_cmd, "", nodeinfo.DeviceType(ParsedResult.NodeID))
            Dim DeviceID As String = If(ParsedResult.CmdString = SMS_help_cmd, "", nodeinfo.DeviceID(ParsedResult.NodeID))
            ' The channel count decides how many consecutive node IDs the reset, enable and
            ' disable loops touch, and which status or reading layout is used.
            Dim ChannelCount = nodeinfo.GetChannelCountForNode(ParsedResult.NodeID) 'get channel count for this node id
            If DeviceType = "UPS" Then
                ' For nodes whose device type is exactly "UPS", the count is looked up again using
                ' the device identifier rather than the NodeID.
                ChannelCount = nodeinfo.GetChannelCountForNode(DeviceID)
            End If

            Select Case ParsedResult.CmdString
                Case alarm_reset_cmd
                    'Set the alarm rest by clearing the trip status
                    'first check if is wtr type

                    If detail.Contains("WTR") Then
                        ' Clears both limit trips on NodeID and the IDs after it; e.g. NodeID 10
                        ' with 4 channels resets 10 to 13, and a count of 0 makes the loop run
                        ' zero times.
                        For i As Integer = 0 To ChannelCount - 1
                            nodeinfo.LCL_Tripped(ParsedResult.NodeID + i) = False
                            nodeinfo.UCL_Tripped(ParsedResult.NodeID + i) = False
                        Next
                    ElseIf DeviceType.Contains("UPS") And ChannelCount >= 3 Then 'the first three channels are special
                        For i As Integer = 0 To ChannelCount - 1
                            nodeinfo.LCL_Tripped(ParsedResult.NodeID + i) = False
                            nodeinfo.UCL_Tripped(ParsedResult.NodeID + i) = False
                        Next
                    Else
                        nodeinfo.LCL_Tripped(ParsedResult.NodeID) = False
                        nodeinfo.UCL_Tripped(ParsedResult.NodeID) = False
                    End If
                    sb.Append(sitenodeStr & vbCrLf & "Alarms for " & nodedescStr & " Reset")
                Case alarm_status_cmd
                    'check if is wtr type
                    Dim tank_bad As Boolean = False
                    Dim hi_lvl As Boolean = False
                    Dim hi_hi_temp As Boolean = False
                    Dim low_hi_temp As Boolean = False
                    Dim hi_hi_res As Boolean = False
                    Dim low_hi_res As Boolean = False
                    Dim difftimer_bad As Boolean = False
                    Dim lo_lvl As Boolean = False

                    ' The 4-channel WTR layout prints only three of the four values passed to
                    ' GetWTRNodeStatus.
                    If detail.Contains("WTR") And ChannelCount = 4 Then
                        nodeinfo.GetWTRNodeStatus(ParsedResult.NodeID, hi_lvl, hi_hi_res, hi_hi_temp, low_hi_res)
                        sb.Append(sitenodeStr & vbCrLf)
                        sb.Append("Alarm Status " & nodedescStr & vbCrLf)
                        sb.Append(" DoorSwitch: " & IIf(hi_lvl = True, "OPEN", "CLOSED") & vbCrLf)
                        sb.Append("Temperature:UpperLimit " & IIf(hi_hi_temp = True, "Tripped", "Normal") & vbCrLf)
                        sb.Append("Temperature:LowerLimit " & IIf(low_hi_res = True, "Tripped", "Normal"))

                    ElseIf detail.Contains("WTR") And ChannelCount = 3 Then
                        nodeinfo.GetWSTMReadingConditionByNodeID(ParsedResult.NodeID, location, condition, nodedescStr)
                        sb.Append(sitenodeStr & vbCrLf)
                        sb.Append("Alarm Status " & nodedescStr & vbCrLf)
                        sb.Append("Condition is " & condition & vbCrLf)

                    ElseIf DeviceType.Contains("UPS") And ChannelCount >= 3 Then 'the first three channels are special
                        ' The six flags come back in the order voltage upper, voltage lower,
                        ' temperature upper, temperature lower, resistance upper, resistance
                        ' lower, matching the lines below.
                        nodeinfo.GetWTRUPS_NodeStatus(ParsedResult.NodeID, difftimer_bad, lo_lvl, hi_lvl, hi_hi_res, hi_hi_temp, low_hi_res)
                        sb.Append(sitenodeStr & vbCrLf)
                        sb.Append("Alarm Status " & nodedescStr & vbCrLf)
                        sb.Append("Voltage:UpperLimit " & IIf(difftimer_bad = True, "Tripped", "Normal") & vbCrLf)
                        sb.Append("Voltage:LowerLimit " & IIf(lo_lvl = True, "Tripped", "Normal") & vbCrLf)
                        sb.Append("Temperature:UpperLimit " & IIf(hi_lvl = True, "Tripped", "Normal") & vbCrLf)
                        sb.Append("Temperature:LowerLimit " & IIf(hi_hi_res = True, "Tripped", "Normal") & vbCrLf)
                        sb.Append("Resistance:UpperLimit " & IIf(hi_hi_temp = True, "Tripped", "Normal") & vbCrLf)
                        sb.Append("Resistance:LowerLimit " & IIf(low_hi_res = True, "Tripped", "Normal"))

                    Else
                        'Get alarm readings
                        nodeinfo.GetNodeStatus(ParsedResult.NodeID, tank_bad, low_hi_temp)
                        sb.Append(sitenodeStr & vbCrLf)
                        sb.Append("Alarm Status " & nodedescStr & vbCrLf)
                        sb.Append(" Upper Limit: " & IIf(tank_bad = True, "Tripped", "Normal") & vbCrLf)
                        sb.Append(" Lower Limit: " & IIf(low_hi_temp = True, "Tripped", "Normal"))
                    End If
                Case alarm_enable_cmd
                    'check wtr type
                    If detail.Contains("WTR") Then
                        ' SMS_Enabled is written as 1 or 0 across the same ID range that the reset
                        ' uses.
                        For i As Integer = 0 To ChannelCount - 1
                            nodeinfo.SMS_Enabled(ParsedResult.NodeID + i) = 1
                        Next
                    ElseIf DeviceType.Contains("UPS") And ChannelCount >= 3 Then 'the first three channels are special
                        For i As Integer = 0 To ChannelCount - 1
                            nodeinfo.SMS_Enabled(ParsedResult.NodeID + i) = 1
                        Next

                    Else
                        nodeinfo.SMS_Enabled(ParsedResult.NodeID) = 1
                    End If
                    sb.Append(sitenodeStr & vbCrLf & "SMS Alarms for " & nodedescStr & " Enabled")
                Case alarm_disable_cmd
                    'check wtr type
                    If detail.Contains("WTR") Then
                        For i As Integer = 0 To ChannelCount - 1
                            nodeinfo.SMS_Enabled(ParsedResult.NodeID + i) = 0
                        Next

                    ElseIf DeviceType.Contains("UPS") And ChannelCount >= 3 Then 'the first three channels are special
                        For i As Integer = 0 To ChannelCount - 1
                            nodeinfo.SMS_Enabled(ParsedResult.NodeID + i) = 0
                        Next

                    Else
                        nodeinfo.SMS_Enabled(ParsedResult.NodeID) = 0
                    End If
                    sb.Append(sitenodeStr & vbCrLf & "SMS Alarms for " & nodedescStr & " Disabled")
                Case transmit_reading_cmd
                    'check wtr type
                    If detail.Contains("WTR") And ChannelCount = 4 Then
                        ' A history window of 0 asks each reading method for the current reading
                        ' only; TH below passes the parsed duration to the same four methods.
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetWTRReadings(ParsedResult.NodeID, 0))
                    ElseIf detail.Contains("WTR") And ChannelCount = 3 Then
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetWTR2Readings(ParsedResult.NodeID, 0))
                    ElseIf DeviceType.Contains("UPS") And ChannelCount >= 3 Then 'the first three channels are special
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetWTRUPS_Readings(ParsedResult.NodeID, 0))
                    Else
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetReadings(ParsedResult.NodeID, 0))
                    End If
                Case transmit_history_cmd
                    'check wtr type
                    If detail.Contains("WTR") And ChannelCount = 4 Then
                        ' When TH is sent with only a NodeID, duration is 0 and the reply equals a
                        ' TR reply.
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetWTRReadings(ParsedResult.NodeID, ParsedResult.duration))
                    ElseIf detail.Contains("WTR") And ChannelCount = 3 Then
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetWTR2Readings(ParsedResult.NodeID, ParsedResult.duration))
                    ElseIf DeviceType.Contains("UPS") And ChannelCount >= 3 Then 'the first three channels are special
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetWTRUPS_Readings(ParsedResult.NodeID, ParsedResult.duration))
                    Else
                        sb.Append(sitenodeStr & vbCrLf & nodeinfo.GetReadings(ParsedResult.NodeID, ParsedResult.duration))
                    End If
                Case SMS_help_cmd
                    ' sitenodeStr is followed directly by the legend with no line break, and no
                    ' node lookup is done for help.
                    sb.Append(sitenodeStr & "K-Key,S-SiteID,N-NodeID,D-Duration" & vbCrLf)
                    sb.Append("K ?AR?S,N Alrm Reset" & vbCrLf)
                    sb.Append("K ?AS?S,N Alrm Status" & vbCrLf)
                    sb.Append("K ?AE?S,N Alrm Enable" & vbCrLf)
                    sb.Append("K ?AD?S,N Alrm Disable" & vbCrLf)
                    sb.Append("K ?TR?S,N Xmit Reading" & vbCrLf)
                    sb.Append("K ?TH?S,N,D Xmit History" & vbCrLf)
                    sb.Append("K ??S Help" & vbCrLf)
                Case Reboot_Server_cmd
                    ' No text is appended, so the returned reply is an empty string, and this call
                    ' blocks until the batch file exits.
                    RestartServer()
                Case Restart_Service_cmd
                    RestartService()
                Case Else
                    ' Str puts a leading space in front of non-negative numbers, so NodeID 5
                    ' appears as ": 5".
                    sb.Append(sitenodeStr & vbCrLf & "Unrecognized Command: " & ParsedResult.CmdString & ":" & Str(ParsedResult.NodeID))
            End Select

        Else
            ' A failed parse returns this fixed text without the site name, because no site or
            ' node prefix has been built.
            sb.Append("Unrecognized Command")
        End If
        ' The full reply is logged at DEBUG with the site name in front, so replies can be traced
        ' without INFO noise.
        _logData.Log(SiteSettings.SiteName & vbCrLf & sb.ToString(), MODULE_NAME, clsLog._logLevelType.DEBUG)
        _logData.Log("exit ComposeResponse()", MODULE_NAME, clsLog._logLevelType.INFO)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Parses "?CC?N" or "?CC?N,D" into a command code, NodeID and duration; a missing part or bad
    ''' number throws inside the Try and is returned as invalid instead of being raised.
    ''' </summary>
    Private Function ParseCmd(ByVal input_string As String) As UserCmdStructure

        'This function takes the input arguemnt and parsed it to tell whether it matches the command syntax.
        'It will identify the command and the NodeID arguements
        'when called during data processing, the input string consists of data
        'that has been received from the sms server.

        _logData.Log("enter ParseCmd()", MODULE_NAME, clsLog._logLevelType.INFO)
        _logData.Log(input_string, MODULE_NAME, clsLog._logLevelType.INFO)

        ' A new structure starts with valid False and numeric fields 0, so every early exit
        ' through the Catch reports an invalid command.
        Dim ParsedResult As New UserCmdStructure

        Try
            'check to see if the input matches the general syntax
            'valid syntax is ?xx?  xx is the command
            input_string = Trim(UCase(input_string))

            'check for "??"
            If input_string.Contains(command_syntax1) Then
                ' This is reached only when the payload contains the literal bracketed sequence,
                ' and it yields the help code with NodeID 0.
                ParsedResult.CmdString = CmdChar
                ParsedResult.valid = True

            Else

                Dim cmdcharsplit As String()
                ' "?TH?5,24" splits into "", "TH" and "5,24"; with fewer than three pieces, index
                ' 2 throws and the Catch marks the result invalid.
                cmdcharsplit = Split(input_string, CmdChar)
                ' Only piece 2 is examined, so anything after a third "?" is dropped.
                Dim commaSplit() As String = Split(cmdcharsplit(2), ",")
                If commaSplit.Length = 1 Then


                    ParsedResult.CmdString = cmdcharsplit(1)
                    ' If piece 2 is not numeric, valid is set False here, and the assignment on
                    ' the next line then throws an InvalidCastException that the Catch also
                    ' reports as invalid.
                    ParsedResult.valid = IsNumeric(cmdcharsplit(2))
                    ParsedResult.NodeID = cmdcharsplit(2)
                    ParsedResult.duration = 0
                ElseIf commaSplit.Length = 2 Then
                    ParsedResult.CmdString = cmdcharsplit(1)
                    ' "5,24" gives NodeID 5 and duration 24; non-numeric parts make CInt throw
                    ' before valid can be used.
                    ParsedResult.valid = IsNumeric(commaSplit(0)) And IsNumeric(commaSplit(1))
                    ParsedResult.NodeID = CInt(commaSplit(0))
                    ParsedResult.duration = CInt(commaSplit(1))
                Else
                    ' Three or more comma-separated arguments are rejected, and CmdString is left
                    ' unset.
                    ParsedResult.valid = False
                End If


            End If
        Catch ex As Exception
            ' The exception message is logged at ERROR, and the caller only sees valid False.
            _logData.Log(ex.Message, MODULE_NAME, clsLog._logLevelType.ERROR)
            ParsedResult.valid = False
        End Try

        _logData.Log("exit ParseCmd()", MODULE_NAME, clsLog._logLevelType.INFO)

        Return ParsedResult

    End Function
    ''' <summary>
    ''' Runs RestartServer.bat from a fixed program folder with a visible console window, and blocks
    ''' the calling thread until the script ends.
    ''' </summary>
    Public Sub RestartServer()
        _logData.Log("Start RestartServer()", MODULE_NAME, clsLog._logLevelType.INFO)
        Using p As New Process()
        Dim ResourcePath As String = String.Format("C:\Program Files\Contoso Devices")
        p.StartInfo.WorkingDirectory = ResourcePath
        p.StartInfo.FileName = "RestartServer.bat"
        p.StartInfo.CreateNoWindow = False
        p.Start()
        ' The Using block disposes the Process object only after the script has exited.
        p.WaitForExit()
        End Using
    End Sub
    ''' <summary>
    ''' Works the same way as RestartServer but runs the services restart script, so an SMS reply
    ''' for RS is sent only after this returns.
    ''' </summary>
    Public Sub RestartService()
        _logData.Log("Start RestartService()", MODULE_NAME, clsLog._logLevelType.INFO)
        Using p As New Process()
        Dim ResourcePath As String = String.Format("C:\Program Files\Contoso Devices")
        p.StartInfo.WorkingDirectory = ResourcePath
        p.StartInfo.FileName = "RestartTALVITRAServices.bat"
        p.StartInfo.CreateNoWindow = False
        p.Start()
        p.WaitForExit()
        End Using
    End Sub
End Class
