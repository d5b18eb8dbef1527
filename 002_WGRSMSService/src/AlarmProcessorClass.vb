''' <summary>
''' Evaluates sensor readings against per-node limits and counts consecutive out-of-range readings.
''' When a node's count reaches its configured limit, it builds alarm text, marks a tripped flag on
''' NodeInfoClass and emails the text to each configured recipient through SendNotification. Each
''' public Check method serves one kind of device: flag-driven single-value nodes, packed
''' humidity/temperature LoRa nodes, a battery-aware variant, and freezer, UPS and WSTM devices
''' whose channels sit at consecutive node IDs. Counters and tripped flags live on NodeInfoClass,
''' and CheckExceedance and CheckHTExceedance also carry counts in Shared dictionaries common to
''' every instance. The NodeInfoClass tripped flags are only ever set here, never cleared, so a
''' tripped limit stays silent until other code resets it.
''' </summary>
Public Class AlarmProcessorClass
    Private Const MODULE_NAME As String = "AlarmProcessorClass"
    ''' <summary>
    ''' Number of minutes a freezer binary channel must stay in its upper-limit state, measured from
    ''' its first counted excursion, before CheckFreezerWTRExceedance trips it. It is compared with
    ''' TimeSpan.TotalMinutes using &gt;=.
    ''' </summary>
    Private Const FREEZER_DOOROPEN_TIME As Integer = 10

    ''' <summary>
    ''' Shared flags keyed by node ID that make each HT limit trip alternate between sending and
    ''' silencing. When a trip finds no entry or False, it sends the alarm and stores True. When it
    ''' finds True, it sets the node's overall UCL_Tripped or LCL_Tripped instead of sending, and
    ''' stores False. Being Shared, the four dictionaries hold this state for every instance.
    ''' </summary>
    Private Shared _UCL_Humidity_Tripped As New Dictionary(Of Integer, Boolean)
    Private Shared _LCL_Humidity_Tripped As New Dictionary(Of Integer, Boolean)
    Private Shared _UCL_Temperature_Tripped As New Dictionary(Of Integer, Boolean)
    Private Shared _LCL_Temperature_Tripped As New Dictionary(Of Integer, Boolean)

    ''' <summary>
    ''' Shared running count used by CheckExceedance and by the humidity checks of
    ''' CheckHTExceedance. Each counted reading sets NodeInfo's counter to this value plus one and
    ''' writes the result back here. An entry is seeded from NodeInfo the first time a node ID is
    ''' seen, and from then on this dictionary, not NodeInfo, is the source of the count.
    ''' </summary>
    Private Shared _Excursion_Count As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Same scheme as _Excursion_Count, but for the temperature counter Excursion_Counter_Second of
    ''' the HT checks.
    ''' </summary>
    Private Shared _Excursion_Count_Second As New Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Checks one single-value reading using the UCLAlarm and LCLAlarm flags already set on
    ''' nodeData; it does not compare the reading to limits itself. Only one limit is counted per
    ''' call: the upper one when its flag is set and it is not yet tripped, otherwise the lower one.
    ''' The method sends the alarm itself and also returns its text, or an empty string. Example
    ''' with Excursion_Limit 3: three calls with UCLAlarm count 1, 2, 3; the third sends, sets
    ''' UCL_Tripped and zeroes the count. An in-limit reading in between restarts the count at 0.
    ''' </summary>
    Public Function CheckExceedance(ByRef nodeData As NodeInfoClass.NodeData, ByVal NodeInfo As NodeInfoClass, ByVal SMSInterface As SMSInterfaceClass, ByVal SiteSettings As SiteSettingsClass) As String
        'Add reasons for alarm condition, because one node can cause high temperature as well as low temperature in the same reading.
        _logData.Log("enter CheckExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Dim AlarmMsg As String = "" 'Message to be passed back to calling sub
        Dim NodeDetail As String = ""
        Dim DeviceNodeText = String.Empty
        Dim _nodeID = nodeData.NodeID
        Dim _reading = nodeData.Reading
        Try
            With NodeInfo
                ' NodeDetail chooses how the reading and ID are shown below. A Nothing detail is
                ' allowed and is handled as a plain numeric node.
                NodeDetail = NodeInfo.NodeDetail(_nodeID)
                'For BINARY -A/I: when electricity is on NO=0(Inactive), NC=1(Active)
                'For BINARY -O/O: when electricity is on NO=0(Off), NC=1(On)
                'For BINARY -O/C: when electricity is on Open Contact=0(Open), Closed Contact = 1(Closed)
                If Not _Excursion_Count.ContainsKey(_nodeID) Then
                    ' The count is seeded from NodeInfo only the first time this node is seen.
                    ' Later calls read the running count from the dictionary, so the count carries
                    ' over between calls.
                    _Excursion_Count.Add(_nodeID, .Excursion_Counter(_nodeID))
                End If
                'Check for UCL first
                If nodeData.UCLAlarm = True And .UCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                    ' Counting starts from the shared copy rather than from NodeInfo. The two are
                    ' brought back in step by the write-back after this branch. A node already
                    ' tripped for this limit, or with SMS disabled, skips this branch.
                    .Excursion_Counter(_nodeID) = _Excursion_Count(_nodeID) + 1
                    _logData.Log(".Excursion_Counter for " & _nodeID & ": " & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                    ' The limit is inclusive, so a limit of 1, or of 0 or less, alarms on the
                    ' first counted reading.
                    If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                        ' Binary nodes show their state as a word from GetBinaryReading, such as
                        ' ON or OPEN, instead of a number. Their ID is always the plain formatted
                        ' number.
                        If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("BINARY") Then
                            Dim ReadingString As String = String.Empty
                            ReadingString = GetBinaryReading(_reading, NodeDetail)
                            AlarmMsg = "ALARM: Node " & Format(_nodeID, "#,##0") & " " & .Description(_nodeID) & vbCrLf & ReadingString & .Units(_nodeID) & " exceeds/equal upper limit of " & Format(.UCL(_nodeID), "#,##0.0")
                        Else
                            Dim LoRaNodeId As String
                            ' LoRa nodes show a decoded device ID: details containing Mode use
                            ' GetLoRaNodeID_NewScheme, and other LoRa nodes use GetLoRaNodeID. Any
                            ' other node shows its ID with group separators, e.g. 12345 as 12,345
                            ' under a culture that uses commas.
                            If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("LoRa") Then
                                If NodeDetail.Contains("Mode") Then
                                    LoRaNodeId = GetLoRaNodeID_NewScheme(_nodeID)
                                Else
                                    LoRaNodeId = GetLoRaNodeID(_nodeID)
                                End If
                            Else
                                LoRaNodeId = Format(_nodeID, "#,##0")
                            End If
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_reading, "#,##0.0") & .Units(_nodeID) & " exceeds upper limit of " & Format(.UCL(_nodeID), "#,##0.0")
                        End If
                        ' Once set, this flag makes later readings with UCLAlarm skip this branch.
                        ' They no longer add to the count until the flag is cleared elsewhere.
                        .UCL_Tripped(_nodeID) = True
                        .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                    End If
                    'Same counter for the individual node to count how many times it exceeds.
                    _Excursion_Count(_nodeID) = .Excursion_Counter(_nodeID)
                ElseIf nodeData.LCLAlarm = True And .LCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                    ' This branch is reached only when the upper branch did not apply. A reading
                    ' with both flags set is counted here only if its upper limit is already
                    ' tripped.
                    .Excursion_Counter(_nodeID) = _Excursion_Count(_nodeID) + 1
                    _logData.Log(".Excursion_Counter for " & _nodeID & ": " & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                    If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                        If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("BINARY") Then
                            Dim ReadingString As String = String.Empty
                            ReadingString = GetBinaryReading(_reading, NodeDetail)
                            AlarmMsg = "ALARM: Node " & Format(_nodeID, "#,##0") & " " & .Description(_nodeID) & vbCrLf & ReadingString & .Units(_nodeID) & " is below/equal lower limit of " & Format(.LCL(_nodeID), "#,##0.0")
                        Else
                            Dim LoRaNodeId As String
                            If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("LoRa") Then
                                If NodeDetail.Contains("Mode") Then
                                    LoRaNodeId = GetLoRaNodeID_NewScheme(_nodeID)
                                Else
                                    LoRaNodeId = GetLoRaNodeID(_nodeID)
                                End If
                            Else
                                LoRaNodeId = Format(_nodeID, "#,##0")
                            End If
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_reading, "#,##0.0") & .Units(_nodeID) & " is below lower limit of " & Format(.LCL(_nodeID), "#,##0.0")
                        End If
                        .LCL_Tripped(_nodeID) = True
                        .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                    End If
                    'Same counter for the individual node to count how many times it exceeds.
                    _Excursion_Count(_nodeID) = .Excursion_Counter(_nodeID)
                Else
                    ' Reached by in-range readings and by readings whose limit is already tripped
                    ' or whose node has SMS disabled. Every one of them restarts the consecutive
                    ' count at zero, both on NodeInfo and in the shared copy.
                    AlarmMsg = ""
                    _logData.Log("NodeID=" & _nodeID & ";Reading=" & _reading, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                    .Excursion_Counter(_nodeID) = 0
                    'Same counter for the individual node to count how many times it exceeds.
                    _Excursion_Count(_nodeID) = .Excursion_Counter(_nodeID)
                End If

                ' The notification is sent here, once per call. The returned text is empty
                ' whenever no alarm was built.
                If Len(AlarmMsg) > 0 Then
                    SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                    _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                Else
                    _logData.Log("No alarm condition for Node = " & _nodeID, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                End If
            End With
        Catch ex As Exception
            ' Any exception, including one from SendNotification, is only logged. The method then
            ' returns whatever AlarmMsg held at that moment, which can be an alarm built but not
            ' fully sent.
            _logData.Log(ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.criticalerror)
        End Try
        _logData.Log("exit CheckExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Return AlarmMsg
    End Function

    ''' <summary>
    ''' Decodes the temperature packed above the low byte of a LoRa reading. It drops the low 8 bits
    ''' and reads the result as a signed 16-bit count of tenths of a degree Celsius, then converts
    ''' to Fahrenheit when IsCelsius is False. Example: 60205 shifts to 235, giving 23.5 C or 74.3
    ''' F. Example: 16764456 shifts to 65486, which becomes -50, giving -5.0 C.
    ''' </summary>
    Public Function GetLoRaTempValue(ByVal Reading As Decimal, ByVal IsCelsius As Boolean) As Decimal
        Try
            Dim temp As Decimal
            ' Convert.ToInt64 rounds a fractional reading to the nearest integer, with halves
            ' going to the even value, before the shift.
            temp = Convert.ToInt64(Reading) >> 8
            ' Values of 32768 and above are the negative half of a 16-bit two's-complement number,
            ' e.g. 65486 - 65536 = -50.
            temp = IIf(temp < 32768, temp, temp - 65536)
            temp = temp / 10
            If Not IsCelsius Then
                temp = (32 + (temp * 1.8))
            End If
            Return temp
        Catch ex As Exception
            ' After logging, the function ends without a Return, so Visual Basic yields the
            ' Decimal default of 0.
            _logData.Log("GetLoRaTempValue() Error;" & ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        End Try

    End Function

    ''' <summary>
    ''' Checks a LoRa humidity/temperature node whose one reading packs humidity in the low byte and
    ''' a signed tenth-degree temperature above it. Humidity and temperature have separate limits,
    ''' tripped flags and counters: Excursion_Counter for humidity, Excursion_Counter_Second for
    ''' temperature. The upper and lower checks are independent Ifs, so one call can count, and
    ''' alarm on, both channels. Each alarm is sent as soon as it is built. The returned text is
    ''' only the last message built, including one whose sending the shared flag suppressed.
    ''' </summary>
    Public Function CheckHTExceedance(ByRef nodeData As NodeInfoClass.NodeData, ByVal NodeInfo As NodeInfoClass, ByVal SMSInterface As SMSInterfaceClass, ByVal SiteSettings As SiteSettingsClass) As String
        _logData.Log("enter CheckHTExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Dim AlarmMsg As String = "" 'Message to be passed back to calling sub
        Dim DeviceNodeText = String.Empty
        Dim _nodeID = nodeData.NodeID
        Dim _reading = nodeData.Reading
        ' The low byte is humidity in percent; e.g. reading 60205 gives 60205 And 255 = 45. A
        ' fractional reading is rounded to an integer before masking.
        Dim _humidity As Decimal = CType(_reading, Int64) And &HFF
        ' The temperature is decoded in the node's own units: Celsius when Units is C or °C,
        ' Fahrenheit otherwise. It is therefore compared with temperature limits held in those
        ' same units.
        Dim _temperature = GetLoRaTempValue(_reading, NodeInfo.Units(_nodeID) = "C" OrElse NodeInfo.Units(_nodeID) = "°C")
        Try
            With NodeInfo
                Dim LoRaNodeId As String
                ' Every node handled here is shown by a decoded LoRa ID. Mode in the detail
                ' selects the newer bit layout.
                If NodeInfo.NodeDetail(_nodeID).Contains("Mode") Then
                    LoRaNodeId = GetLoRaNodeID_NewScheme(_nodeID)
                Else
                    LoRaNodeId = GetLoRaNodeID(_nodeID)
                End If
                'For BINARY -A/I: when electricity is on NO=0(Inactive), NC=1(Active)
                'For BINARY -O/O: when electricity is on NO=0(Off), NC=1(On)
                'For BINARY -O/C: when electricity is on Open Contact=0(Open), Closed Contact = 1(Closed)
                If Not _Excursion_Count.ContainsKey(_nodeID) Then
                    ' Both shared counts are seeded from NodeInfo the first time a node is seen
                    ' and are carried in the dictionaries afterwards.
                    _Excursion_Count.Add(_nodeID, .Excursion_Counter(_nodeID))
                End If
                'Second excursion counter to check how many times the temperature exceeds.
                If Not _Excursion_Count_Second.ContainsKey(_nodeID) Then
                    _Excursion_Count_Second.Add(_nodeID, .Excursion_Counter_Second(_nodeID))
                End If

                ' _Alarmsend records whether any notification went out in this call. The two
                ' Counted flags record which counters this call advanced. All three decide what
                ' the block at the end resets.
                Dim _Alarmsend As Boolean = False
                Dim _humidityCounted As Boolean = False
                Dim _temperatureCounted As Boolean = False
                'Check for UCL first
                If .UCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then

                    'Configurable UCL and LCL humidity
                    If .UCL_Humidity(_nodeID) > .LCL_Humidity(_nodeID) AndAlso _humidity > .UCL_Humidity(_nodeID) And Not .UCL_Humidity_Tripped(_nodeID) Then
                        ' A humidity limit applies only while UCL_Humidity is greater than
                        ' LCL_Humidity, so equal values such as 0 and 0 switch off both humidity
                        ' checks. The test is strict: a humidity of 70 against an upper limit of
                        ' 70 is not counted.
                        .Excursion_Counter(_nodeID) = _Excursion_Count(_nodeID) + 1
                        _humidityCounted = True
                        _logData.Log(".Excursion_Counter for " & LoRaNodeId & ": " & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        ' Reaching the limit always builds the message and sets
                        ' UCL_Humidity_Tripped, whether or not the shared flag then lets the
                        ' message be sent.
                        If .Excursion_Counter(_nodeID) >= .Excursion_Limit_Humidity(_nodeID) Then
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_humidity, "#,##0") & "% exceeds upper limit of " & Format(.UCL_Humidity(_nodeID), "#,##0")
                            .UCL_Humidity_Tripped(_nodeID) = True
                            .Excursion_Counter(_nodeID) = 0 'Reset excursion counter

                            ' Example sequence: the first trip finds no entry, sends, and stores
                            ' True. The next trip, possible only after UCL_Humidity_Tripped is
                            ' cleared again, sends nothing, stores False and sets UCL_Tripped,
                            ' which shuts this whole upper block. The trip after that sends again.
                            If _UCL_Humidity_Tripped.ContainsKey(_nodeID) Then
                                If _UCL_Humidity_Tripped(_nodeID) Then
                                    'disable node and reset alarm tripped flag
                                    .UCL_Tripped(_nodeID) = True
                                    _UCL_Humidity_Tripped(_nodeID) = False
                                Else
                                    _UCL_Humidity_Tripped(_nodeID) = True
                                    SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                    _Alarmsend = True
                                    _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                                End If
                            Else
                                _UCL_Humidity_Tripped.Add(_nodeID, True)
                                SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                _Alarmsend = True
                                _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                            End If
                        End If
                        'Same counter for the individual node to count how many times it exceeds.

                        _Excursion_Count(_nodeID) = .Excursion_Counter(_nodeID)
                    End If
                    'Check the temperature of HT.
                    If .UCL_Temperature(_nodeID) > .LCL_Temperature(_nodeID) AndAlso _temperature > .UCL_Temperature(_nodeID) And Not .UCL_Temperature_Tripped(_nodeID) Then
                        ' Temperature uses the second counter and Excursion_Limit_Temerature with
                        ' the same strict test, and applies only while UCL_Temperature exceeds
                        ' LCL_Temperature. With limits 2.0 and 8.0, a decoded 8.0 is not counted
                        ' but 8.1 is.
                        .Excursion_Counter_Second(_nodeID) = _Excursion_Count_Second(_nodeID) + 1
                        _temperatureCounted = True
                        _logData.Log(".Excursion_Counter_Second for " & LoRaNodeId & ": " & .Excursion_Counter_Second(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        If .Excursion_Counter_Second(_nodeID) >= .Excursion_Limit_Temerature(_nodeID) Then
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_temperature, "#,##0.0") & .Units(_nodeID) & " exceeds upper limit of " & Format(.UCL_Temperature(_nodeID), "#,##0.0")
                            .UCL_Temperature_Tripped(_nodeID) = True
                            .Excursion_Counter_Second(_nodeID) = 0 'Reset excursion counter

                            ' Same alternation as for humidity, using the temperature flag. A
                            ' silent trip here also sets UCL_Tripped, so it ends upper checks for
                            ' humidity as well.
                            If _UCL_Temperature_Tripped.ContainsKey(_nodeID) Then
                                If _UCL_Temperature_Tripped(_nodeID) Then
                                    'disable node and reset alarm tripped flag
                                    .UCL_Tripped(_nodeID) = True
                                    _UCL_Temperature_Tripped(_nodeID) = False
                                Else
                                    _UCL_Temperature_Tripped(_nodeID) = True
                                    SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                    _Alarmsend = True
                                    _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                                End If
                            Else
                                _UCL_Temperature_Tripped.Add(_nodeID, True)
                                SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                _Alarmsend = True
                                _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                            End If
                        End If
                        ' The value is written back even after a trip, so the shared count is 0
                        ' once the limit has been reached.
                        _Excursion_Count_Second(_nodeID) = .Excursion_Counter_Second(_nodeID)
                    End If
                End If
                ' Lower-limit checks run after the upper ones and do not depend on them. They
                ' still run when an upper alarm was just sent or UCL_Tripped was just set, and
                ' LCL_Tripped shuts this block for both channels.
                If .LCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                    ' This check shares the humidity counter with the upper check. While the limit
                    ' applies, a reading cannot be both above UCL_Humidity and below LCL_Humidity,
                    ' so this counter grows by at most one per call.
                    If .UCL_Humidity(_nodeID) > .LCL_Humidity(_nodeID) AndAlso _humidity < .LCL_Humidity(_nodeID) And Not .LCL_Humidity_Tripped(_nodeID) Then
                        .Excursion_Counter(_nodeID) = _Excursion_Count(_nodeID) + 1
                        _humidityCounted = True
                        _logData.Log(".Excursion_Counter for " & LoRaNodeId & ": " & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        If .Excursion_Counter(_nodeID) >= .Excursion_Limit_Humidity(_nodeID) Then
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_humidity, "#,##0") & "% is below lower limit of " & Format(.LCL_Humidity(_nodeID), "#,##0")
                            .LCL_Humidity_Tripped(_nodeID) = True
                            .Excursion_Counter(_nodeID) = 0 'Reset excursion counter

                            ' Lower humidity alternation. Its silent path sets LCL_Tripped, which
                            ' ends lower checks for both humidity and temperature.
                            If _LCL_Humidity_Tripped.ContainsKey(_nodeID) Then
                                If _LCL_Humidity_Tripped(_nodeID) Then
                                    'disable node and reset alarm tripped flag
                                    .LCL_Tripped(_nodeID) = True
                                    _LCL_Humidity_Tripped(_nodeID) = False
                                Else
                                    _LCL_Humidity_Tripped(_nodeID) = True
                                    SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                    _Alarmsend = True
                                    _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                                End If
                            Else
                                _LCL_Humidity_Tripped.Add(_nodeID, True)
                                SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                _Alarmsend = True
                                _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                            End If

                        End If
                        'Same counter for the individual node to count how many times it exceeds.

                        _Excursion_Count(_nodeID) = .Excursion_Counter(_nodeID)
                    End If
                    'Check the lower temperature limit of HT.
                    If .UCL_Temperature(_nodeID) > .LCL_Temperature(_nodeID) AndAlso _temperature < .LCL_Temperature(_nodeID) And Not .LCL_Temperature_Tripped(_nodeID) Then
                        ' The lower temperature test is also strict: with LCL_Temperature 2.0, a
                        ' decoded 1.9 counts and 2.0 does not.
                        .Excursion_Counter_Second(_nodeID) = _Excursion_Count_Second(_nodeID) + 1
                        _temperatureCounted = True
                        _logData.Log(".Excursion_Counter_Second for " & LoRaNodeId & ": " & .Excursion_Counter_Second(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        If .Excursion_Counter_Second(_nodeID) >= .Excursion_Limit_Temerature(_nodeID) Then
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_temperature, "#,##0.0") & .Units(_nodeID) & " is below lower limit of " & Format(.LCL_Temperature(_nodeID), "#,##0.0")
                            .LCL_Temperature_Tripped(_nodeID) = True
                            .Excursion_Counter_Second(_nodeID) = 0 'Reset excursion counter

                            ' Lower temperature alternation. Its silent path sets LCL_Tripped.
                            If _LCL_Temperature_Tripped.ContainsKey(_nodeID) Then
                                If _LCL_Temperature_Tripped(_nodeID) Then
                                    'disable node and reset alarm tripped flag
                                    .LCL_Tripped(_nodeID) = True
                                    _LCL_Temperature_Tripped(_nodeID) = False
                                Else
                                    _LCL_Temperature_Tripped(_nodeID) = True
                                    SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                    _Alarmsend = True
                                    _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                                End If
                            Else
                                _LCL_Temperature_Tripped.Add(_nodeID, True)
                                SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                                _Alarmsend = True
                                _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                            End If

                        End If
                        'Same counter for the individual node to count how many times it exceeds.
                        _Excursion_Count_Second(_nodeID) = .Excursion_Counter_Second(_nodeID)
                    End If
                End If

                ' When this call sent no notification, each counter restarts from zero unless this
                ' call counted an excursion for it. That includes calls whose trip was
                ' suppressed by the shared flag.
                If _Alarmsend = False Then
                    _logData.Log("NodeID=" & LoRaNodeId & ";Reading=" & _humidity & " / " & _temperature, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                    ' Example: humidity above its limit but short of its excursion limit, with
                    ' temperature back in range. The humidity count keeps its new value, while the
                    ' temperature count is set to 0.
                    If Not _humidityCounted Then .Excursion_Counter(_nodeID) = 0
                    'Same counter for the individual node to count how many times it exceeds.
                    _Excursion_Count(_nodeID) = .Excursion_Counter(_nodeID)
                    'Reset the temperature excursion counter of HT.
                    If Not _temperatureCounted Then .Excursion_Counter_Second(_nodeID) = 0
                    _Excursion_Count_Second(_nodeID) = .Excursion_Counter_Second(_nodeID)
                    _logData.Log("No alarm condition for Node = " & LoRaNodeId, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                End If
            End With
        Catch ex As Exception
            ' Exceptions from the checks or from SendNotification are only logged. The returned
            ' AlarmMsg may be a message that was built but not sent.
            _logData.Log(ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.criticalerror)
        End Try
        _logData.Log("exit CheckHTExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Return AlarmMsg
    End Function

    ''' <summary>
    ''' Works like CheckExceedance, but checks the battery first, and keeps the count only on
    ''' NodeInfo.Excursion_Counter, without the shared dictionary. Battery, upper and lower checks
    ''' form one If/ElseIf chain over that single counter. A low battery that has not tripped takes
    ''' precedence, and the reading's limit flags are not looked at in that call. Example with
    ''' Excursion_Limit 2: two low-battery calls send the battery alarm on the second and set
    ''' Battery_Tripped. From then on, the UCL and LCL flags are checked again.
    ''' </summary>
    Public Function CheckWGRWIFIExceedance(ByRef nodeData As NodeInfoClass.NodeData, ByVal NodeInfo As NodeInfoClass, ByVal SMSInterface As SMSInterfaceClass, ByVal SiteSettings As SiteSettingsClass) As String
        'Add reasons for alarm condition, because one node can cause high temperature as well as low temperature in the same reading.
        _logData.Log("enter CheckWGRWIFIExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Dim AlarmMsg As String = "" 'Message to be passed back to calling sub
        Dim NodeDetail As String = ""
        Dim DeviceNodeText = String.Empty
        Dim _nodeID = nodeData.NodeID
        Dim _reading = nodeData.Reading
        Dim _batteryStatus As Integer = 100
        Try
            With NodeInfo
                ' The battery value is looked up for this reading's timestamp, so each call judges
                ' the battery at the time of that reading.
                _batteryStatus = .GetBatteryStatus(nodeData.Timestamp, _nodeID)
                NodeDetail = NodeInfo.NodeDetail(_nodeID)
                'Check for BatteryStatus First
                If _batteryStatus < BatteryVoltageTripLimit And .Battery_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                    ' The counter is read and written directly on NodeInfo; this method neither
                    ' reads nor updates _Excursion_Count. The battery test is strict: a status
                    ' equal to BatteryVoltageTripLimit is not low.
                    .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1
                    _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                    If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                        ' The battery alarm always shows the plain formatted node ID and states
                        ' the trip limit it fell below.
                        AlarmMsg = "ALARM: Node " & Format(_nodeID, "#,##0") & " " & .Description(_nodeID) & vbCrLf & "BatteryStatus =" & _batteryStatus & " is below BatteryVoltageTripLimit(" & BatteryVoltageTripLimit & ") "
                        .Battery_Tripped(_nodeID) = True
                        .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                    End If
                ElseIf nodeData.UCLAlarm = True And .UCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                    ' Reached only when the battery branch did not apply: the battery is at or
                    ' above the limit, already tripped, or SMS is disabled. Because the branches
                    ' share one counter, a count begun by one kind of excursion carries into
                    ' another; one low-battery call followed by one UCLAlarm call gives 2.
                    .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1
                    _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                    If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                        If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("BINARY") Then
                            Dim ReadingString As String = String.Empty
                            ReadingString = GetBinaryReading(_reading, NodeDetail)
                            AlarmMsg = "ALARM: Node " & Format(_nodeID, "#,##0") & " " & .Description(_nodeID) & vbCrLf & ReadingString & .Units(_nodeID) & " exceeds/equal upper limit of " & Format(.UCL(_nodeID), "#,##0.0")
                        Else
                            Dim LoRaNodeId As String
                            If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("LoRa") Then
                                If NodeDetail.Contains("Mode") Then
                                    LoRaNodeId = GetLoRaNodeID_NewScheme(_nodeID)
                                Else
                                    LoRaNodeId = GetLoRaNodeID(_nodeID)
                                End If
                            Else
                                LoRaNodeId = Format(_nodeID, "#,##0")
                            End If
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_reading, "#,##0.0") & .Units(_nodeID) & " exceeds upper limit of " & Format(.UCL(_nodeID), "#,##0.0")
                        End If
                        .UCL_Tripped(_nodeID) = True
                        .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                    End If
                ElseIf nodeData.LCLAlarm = True And .LCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                    ' Reached only when neither the battery branch nor the upper branch applied.
                    .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1
                    _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                    If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                        If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("BINARY") Then
                            Dim ReadingString As String = String.Empty
                            ReadingString = GetBinaryReading(_reading, NodeDetail)
                            AlarmMsg = "ALARM: Node " & Format(_nodeID, "#,##0") & " " & .Description(_nodeID) & vbCrLf & ReadingString & .Units(_nodeID) & " is below/equal lower limit of " & Format(.LCL(_nodeID), "#,##0.0")
                        Else
                            Dim LoRaNodeId As String
                            If NodeDetail IsNot Nothing AndAlso NodeDetail.Contains("LoRa") Then
                                If NodeDetail.Contains("Mode") Then
                                    LoRaNodeId = GetLoRaNodeID_NewScheme(_nodeID)
                                Else
                                    LoRaNodeId = GetLoRaNodeID(_nodeID)
                                End If
                            Else
                                LoRaNodeId = Format(_nodeID, "#,##0")
                            End If
                            AlarmMsg = "ALARM: Node " & LoRaNodeId & " " & .Description(_nodeID) & vbCrLf & Format(_reading, "#,##0.0") & .Units(_nodeID) & " is below lower limit of " & Format(.LCL(_nodeID), "#,##0.0")
                        End If
                        .LCL_Tripped(_nodeID) = True
                        .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                    End If
                Else
                    ' Any call that takes no branch sets the shared counter back to 0, so
                    ' excursions must come in consecutive calls to reach the limit.
                    AlarmMsg = ""
                    _logData.Log("NodeID=" & _nodeID & ";Reading=" & _reading, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                    .Excursion_Counter(_nodeID) = 0
                End If

                If Len(AlarmMsg) > 0 Then
                    SendNotification(AlarmMsg, SMSInterface, SiteSettings)
                    _logData.Log(AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                Else
                    _logData.Log("No alarm condition for Node = " & _nodeID, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                End If
            End With
        Catch ex As Exception
            ' As in CheckExceedance, exceptions are logged and the current AlarmMsg is returned.
            _logData.Log(ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.criticalerror)
        End Try
        _logData.Log("exit CheckWGRWIFIExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Return AlarmMsg
    End Function

    ''' <summary>
    ''' Checks a four-channel freezer device whose channels are separate nodes at consecutive IDs
    ''' from nodeData.NodeID: low-stage current, high-stage current, temperature and door switch.
    ''' Each channel is compared with its own UCL (&gt;=) and LCL (&lt;=), counted and alarmed on
    ''' its own, and its notification is sent inside the loop. The builder is cleared after every
    ''' channel, so a completed loop returns an empty string. Example: NodeID 100 checks nodes 100
    ''' to 103, all named from node 100's Description plus a channel suffix.
    ''' </summary>
    Public Function CheckFreezerWTRExceedance(ByRef nodeData As NodeInfoClass.MultiChannelNodeData, ByVal NodeInfo As NodeInfoClass, ByVal SMSInterface As SMSInterfaceClass, ByVal SiteSettings As SiteSettingsClass) As String
        'Add reasons for alarm condition, because one node can cause high temperature as well as low temperature in the same reading.
        _logData.Log("enter CheckFreezerWTRExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Dim AlarmMsgBuilder As New System.Text.StringBuilder
        Dim ReadingString As String = String.Empty
        Dim NodeDetail As String = ""
        Dim _nodeID = nodeData.NodeID
        Dim _timestamp = nodeData.Timestamp
        Dim _reading1 = nodeData.Data1
        Dim _reading2 = nodeData.Data2
        Dim _reading3 = nodeData.Data3
        ' The door state arrives as text: the value OPEN becomes 1.0 and anything else 0.0, so it
        ' can be compared with numeric limits.
        Dim _reading4 As Double = IIf(nodeData.Data4 = "OPEN", 1.0, 0.0)
        Dim _baseDeviceID = nodeData.DeviceID
        Dim _reading As Double = 0
        Dim S As TimeSpan
        Dim _sensorName As String = ""
        Dim _commonDeviceText As String = ""

        Try
            With NodeInfo


                ' A node ID of 0 returns an empty string at once, before any channel is checked
                ' and without the exit log line.
                If _nodeID = 0 Then
                    Return ""
                End If


                ' Channel IDs are derived from NodeID; the DeviceID read above is replaced here.
                _baseDeviceID = _nodeID

                For ix As Integer = 0 To 3  'Four Channel
                    Select Case ix
                        Case 0
                            _reading = _reading1
                            _nodeID = _baseDeviceID
                            _sensorName = .Description(_baseDeviceID) & "-" & "Lowstage Current"
                        Case 1
                            _reading = _reading2
                            _nodeID = _baseDeviceID + 1
                            _sensorName = .Description(_baseDeviceID) & "-" & "Highstage Current"
                        Case 2
                            _reading = _reading3
                            _nodeID = _baseDeviceID + 2   'Sqlserver will never generate nodeid lessthan 2
                            _sensorName = .Description(_baseDeviceID) & "-" & "Temperature"
                        Case 3
                            _reading = _reading4
                            _nodeID = _baseDeviceID + 3   'Sqlserver will never generate nodeid lessthan 2
                            _sensorName = .Description(_baseDeviceID) & "-" & "DoorSwitch"
                    End Select

                    NodeDetail = NodeInfo.NodeDetail(_nodeID)
                    ' The header line for every channel names the site and the base node ID, e.g.
                    ' the site name followed by (100).
                    _commonDeviceText = SiteSettings.SiteName & "(" & _baseDeviceID & ")"
                    ' Both tests are inclusive, and the upper one comes first, so a reading that
                    ' meets both limits is handled as an upper excursion.
                    If _reading >= .UCL(_nodeID) And .UCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then


                        ' A binary channel must stay in its upper state for time as well as for
                        ' count. The time of the first counted excursion is stored while the
                        ' counter is 0, and S is the time elapsed since then.
                        If NodeDetail.Contains("BINARY") Then
                            If .Excursion_Counter(_nodeID) = 0 Then
                                .Excursion_Time(_nodeID) = _timestamp 'TimeOfDay with Hr&Min
                            End If
                            S = CDate(_timestamp) - .Excursion_Time(_nodeID)
                        End If
                        .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1
                        _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                            ' A binary channel at its count limit still waits until S reaches
                            ' FREEZER_DOOROPEN_TIME, and its counter keeps rising meanwhile.
                            ' Example with limit 1 and readings two minutes apart: the first
                            ' reading stores the time, S is 0 and the count becomes 1. Nothing
                            ' trips until the reading taken 10 minutes after the first, which
                            ' alarms and zeroes the counter.
                            If NodeDetail.Contains("BINARY") And S.TotalMinutes >= FREEZER_DOOROPEN_TIME Then
                                ReadingString = GetBinaryReading(_reading, NodeDetail)
                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: Node ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(ReadingString)
                                .UCL_Tripped(_nodeID) = True
                                .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                            ElseIf Not NodeDetail.Contains("BINARY") Then

                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: Node ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(_reading & " " & .Units(_nodeID))
                                AlarmMsgBuilder.Append(" Exceeds Upper limit of ")
                                AlarmMsgBuilder.Append(Format(.UCL(_nodeID), "#,##0.0"))
                                .UCL_Tripped(_nodeID) = True
                                .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                            End If
                        End If


                    ElseIf _reading <= .LCL(_nodeID) And .LCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                        ' The counter is advanced before the door-switch test below, which may
                        ' zero it again.
                        .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1


                        'Skip the Door Switch node alarm check==>(ix = 3 :Sequence 3 is Door node) If a binary contact for a freezer door is set to 
                        ' the "closed" state, then it will give a reading of 1 mA when the current is "on". If the door is open, then it will give a reading of 0 mA. 
                        'This represents the door open/close functionality that we need. By setting the LCL for this binary contact node at 1, when the freezer door is left open 
                        'and the current reading becomes 0 mA, an email/SMS alarm will be generated.

                        If NodeDetail.Contains("BINARY") AndAlso ix = 3 AndAlso _reading <= 0 Then

                            .Excursion_Counter(_nodeID) = 0      'DoorSitch Status is Closed
                            ' Continue For skips the logging, sending and builder clearing for
                            ' this channel. Nothing has been appended yet, so the builder is still
                            ' empty for the next channel.
                            Continue For
                        End If

                        _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        ' The lower branch has no time condition for binary channels, and its
                        ' binary text begins with ALARM: without the word Node.
                        If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                            If NodeDetail.Contains("BINARY") Then
                                ReadingString = GetBinaryReading(_reading, NodeDetail)
                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(ReadingString)
                            Else
                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: Node ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(_reading & " " & .Units(_nodeID))
                                AlarmMsgBuilder.Append(" below Lower limit of ")
                                AlarmMsgBuilder.Append(Format(.LCL(_nodeID), "#,##0.0"))
                            End If
                            .LCL_Tripped(_nodeID) = True
                            .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                        End If
                    Else
                        ' Appending an empty string leaves the builder empty; the effect that
                        ' matters is the counter reset. That reset also restarts the door timer,
                        ' because Excursion_Time is taken only while the counter is 0.
                        AlarmMsgBuilder.Append("")
                        _logData.Log("NodeID=" & _nodeID & ";Reading=" & _reading, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                        .Excursion_Counter(_nodeID) = 0
                    End If

                    ' Each channel that tripped sends its own notification, so one call can send
                    ' up to four messages.
                    If Len(AlarmMsgBuilder.ToString()) > 0 Then
                        SendNotification(AlarmMsgBuilder.ToString(), SMSInterface, SiteSettings)
                        _logData.Log(AlarmMsgBuilder.ToString(), MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                    Else
                        _logData.Log("No alarm condition for Node = " & _nodeID, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)

                    End If

                    ' Clearing after each channel keeps one channel's alarm text out of the next
                    ' channel's message.
                    AlarmMsgBuilder.Remove(0, AlarmMsgBuilder.Length) 'Clear the stringbuilder

                Next

            End With
        Catch ex As Exception
            ' An exception ends the loop, so later channels are not checked in that call. The
            ' returned text is whatever the current channel had appended.
            _logData.Log(ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.criticalerror)
        End Try
        _logData.Log("exit CheckFreezerWTRExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Return AlarmMsgBuilder.ToString()
    End Function

    'WTRUPS
    Public Function CheckWTRUPS_Exceedance(ByRef nodeData As NodeInfoClass.MultiChannelNodeData, ByVal NodeInfo As NodeInfoClass, ByVal SMSInterface As SMSInterfaceClass, ByVal SiteSettings As SiteSettingsClass) As String
        'Add reasons for alarm condition, because one node can cause high temperature as well as low temperature in the same reading.
        _logData.Log("enter CheckWTRUPS_Exceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        ' Three-channel form of the freezer check, for voltage, temperature and resistance nodes
        ' at NodeID, NodeID+1 and NodeID+2. It uses the same inclusive limits, per-channel
        ' counting and per-channel sending, but has no door timing or door skip. The builder is
        ' likewise cleared after each channel, so a completed loop returns an empty string.
        Dim AlarmMsgBuilder As New System.Text.StringBuilder
        Dim ReadingString As String = String.Empty
        Dim NodeDetail As String = ""
        Dim _nodeID = nodeData.NodeID
        Dim _reading1 = nodeData.Data1
        Dim _reading2 = nodeData.Data2
        Dim _reading3 = nodeData.Data3
        Dim _baseDeviceID = nodeData.DeviceID
        Dim _reading As Double = 0
        Dim _sensorName As String = ""
        Dim _commonDeviceText As String = ""

        Try
            With NodeInfo
                ' A node ID of 0 returns an empty string before any channel is checked.
                If _nodeID = 0 Then
                    Return ""
                End If

                ' Example: NodeID 200 checks nodes 200, 201 and 202, all described from node 200.
                _baseDeviceID = _nodeID
                For ix As Integer = 0 To 2 'Three Channel
                    Select Case ix
                        Case 0
                            _reading = _reading1
                            _nodeID = _baseDeviceID
                            _sensorName = .Description(_baseDeviceID) & "-" & "Voltage"
                        Case 1
                            _reading = _reading2
                            _nodeID = _baseDeviceID + 1
                            _sensorName = .Description(_baseDeviceID) & "-" & "Temperature"
                        Case 2
                            _reading = _reading3
                            _nodeID = _baseDeviceID + 2   'Sqlserver will never generate nodeid lessthan 2
                            _sensorName = .Description(_baseDeviceID) & "-" & "Resistance"
                    End Select
                    NodeDetail = NodeInfo.NodeDetail(_nodeID)
                    _commonDeviceText = SiteSettings.SiteName & "(" & _baseDeviceID & ")"
                    ' The upper test comes first and is inclusive. A binary channel's text comes
                    ' from GetBinaryReading; any other channel shows the raw reading with its
                    ' units and the formatted limit.
                    If _reading >= .UCL(_nodeID) And .UCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                        .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1
                        _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                            If NodeDetail.Contains("BINARY") Then
                                ReadingString = GetBinaryReading(_reading, NodeDetail)
                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: Node ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(ReadingString)
                                .UCL_Tripped(_nodeID) = True
                                .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                            ElseIf Not NodeDetail.Contains("BINARY") Then
                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: Node ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(_reading & " " & .Units(_nodeID))
                                AlarmMsgBuilder.Append(" Exceeds Upper limit of ")
                                AlarmMsgBuilder.Append(Format(.UCL(_nodeID), "#,##0.0"))
                                .UCL_Tripped(_nodeID) = True
                                .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                            End If
                        End If
                    ElseIf _reading <= .LCL(_nodeID) And .LCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                        ' The lower excursion test is also inclusive; binary and numeric channels
                        ' trip and reset the same way.
                        .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1
                        _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                        If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                            If NodeDetail.Contains("BINARY") Then
                                ReadingString = GetBinaryReading(_reading, NodeDetail)
                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(ReadingString)
                            Else
                                AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                                AlarmMsgBuilder.Append("ALARM: Node ")
                                AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                                AlarmMsgBuilder.Append(_reading & " " & .Units(_nodeID))
                                AlarmMsgBuilder.Append(" below Lower limit of ")
                                AlarmMsgBuilder.Append(Format(.LCL(_nodeID), "#,##0.0"))
                            End If
                            .LCL_Tripped(_nodeID) = True
                            .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                        End If
                    Else
                        ' Any reading that takes neither branch resets the count to 0, including
                        ' one whose limit is already tripped or whose node has SMS disabled.
                        AlarmMsgBuilder.Append("")
                        _logData.Log("NodeID=" & _nodeID & ";Reading=" & _reading, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                        .Excursion_Counter(_nodeID) = 0
                    End If
                    ' Each tripped channel is sent separately, so one call can send up to three
                    ' messages.
                    If Len(AlarmMsgBuilder.ToString()) > 0 Then
                        SendNotification(AlarmMsgBuilder.ToString(), SMSInterface, SiteSettings)
                        _logData.Log(AlarmMsgBuilder.ToString(), MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                    Else
                        _logData.Log("No alarm condition for Node = " & _nodeID, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                    End If
                    AlarmMsgBuilder.Remove(0, AlarmMsgBuilder.Length) 'Clear the stringbuilder
                Next
            End With
        Catch ex As Exception
            ' An exception ends the loop for the remaining channels; it is logged and the current
            ' builder text is returned.
            _logData.Log(ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.criticalerror)
        End Try
        _logData.Log("exit CheckWTRUPS_Exceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        Return AlarmMsgBuilder.ToString()
    End Function

    'WSTM
    Public Function CheckWSTMExceedance(ByRef nodeData As NodeInfoClass.MultiChannelNodeData, ByVal NodeInfo As NodeInfoClass, ByVal SMSInterface As SMSInterfaceClass, ByVal SiteSettings As SiteSettingsClass) As String
        'Add reasons for alarm condition, because one node can cause high temperature as well as low temperature in the same reading.
        _logData.Log("enter CheckWSTMExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        ' Checks a device by its reported condition text rather than by numeric limits: any
        ' Condition other than Good counts as an excursion. The count uses the node's
        ' Excursion_Counter, and a trip sets its UCL_Tripped flag. The alarm lists Data1 and Data2
        ' as inlet and outlet temperatures in the node's units, then the condition; Data3 is only
        ' logged. The builder is cleared before returning, so the result is empty unless an
        ' exception follows some appended text.
        Dim AlarmMsgBuilder As New System.Text.StringBuilder
        Dim _nodeID = nodeData.NodeID
        Dim _reading1 = nodeData.Data1
        Dim _reading2 = nodeData.Data2
        Dim _reading3 = nodeData.Data3
        Dim _condition = nodeData.Condition
        Dim _baseDeviceID = nodeData.DeviceID
        Dim _sensorName As String = ""
        Dim _commonDeviceText As String = ""
        Try
            With NodeInfo

                ' A node ID of 0 returns an empty string without any check.
                If _nodeID = 0 Then
                    Return ""
                End If


                ' Here the description and header use nodeData.DeviceID, while the limits,
                ' counters, flags and units use nodeData.NodeID.
                _sensorName = .Description(_baseDeviceID)
                _commonDeviceText = SiteSettings.SiteName & "(" & _baseDeviceID & ")"
                ' Any condition other than Good counts, including empty text.
                If _condition <> "Good" And .UCL_Tripped(_nodeID) = False And .SMS_Enabled(_nodeID) Then
                    .Excursion_Counter(_nodeID) = .Excursion_Counter(_nodeID) + 1
                    _logData.Log(".Excursion_Counter(NodeID)=" & .Excursion_Counter(_nodeID), MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                    If .Excursion_Counter(_nodeID) >= .Excursion_Limit(_nodeID) Then
                        AlarmMsgBuilder.Append(_commonDeviceText & vbCrLf)
                        AlarmMsgBuilder.Append("ALARM: Node ")
                        AlarmMsgBuilder.Append(_sensorName & vbCrLf)
                        AlarmMsgBuilder.Append("InletTemp:" & _reading1 & " " & .Units(_nodeID) & vbCrLf)
                        AlarmMsgBuilder.Append("OutletTemp:" & _reading2 & " " & .Units(_nodeID) & vbCrLf)
                        AlarmMsgBuilder.Append(_condition)
                        .UCL_Tripped(_nodeID) = True
                        .Excursion_Counter(_nodeID) = 0 'Reset excursion counter
                    End If
                Else
                    AlarmMsgBuilder.Append("")
                    _logData.Log("NodeID=" & _nodeID & ";Readings=" & _reading1 & ", " & _reading2 & ", " & _reading3 & ", ", MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                    ' A Good condition, an already tripped node or disabled SMS resets the count
                    ' to 0.
                    .Excursion_Counter(_nodeID) = 0
                End If

                If Len(AlarmMsgBuilder.ToString()) > 0 Then
                    SendNotification(AlarmMsgBuilder.ToString(), SMSInterface, SiteSettings)
                    _logData.Log(AlarmMsgBuilder.ToString(), MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
                Else
                    _logData.Log("No alarm condition for Node = " & _nodeID, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
                End If
                AlarmMsgBuilder.Remove(0, AlarmMsgBuilder.Length) 'Clear the stringbuilder
            End With
        Catch ex As Exception
            _logData.Log(ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.criticalerror)
        End Try
        _logData.Log("exit CheckWSTMExceedance()", MODULE_NAME, TextLogger.clsLog._logLevelType.flow)

        Return AlarmMsgBuilder.ToString()

    End Function

    ''' <summary>
    ''' Sends AlarmMsg to the first NumSMSRecipients entries of the site's Email list: by SMTP when
    ''' SMTPServer is set, otherwise by the web email path. The loop counts from 1 while the lists
    ''' are read from 0; a count of 2 sends to Email(0) and Email(1), and a count of 0 sends
    ''' nothing. An exception from either send call goes back to the calling Check method, so
    ''' recipients after the failing one do not receive that alarm.
    ''' </summary>
    Private Sub SendNotification(ByVal AlarmMsg As String, ByVal _SMSInterface As SMSInterfaceClass, ByVal _SiteSettings As SiteSettingsClass)
        Dim TotalRecipients As Integer
        Dim RecipientIndex As Integer
        ' An empty message sends nothing.
        If Len(AlarmMsg) > 0 Then
            'Send the alarm notification from here. Either Email/SMS
            TotalRecipients = _SiteSettings.NumSMSRecipients
            For RecipientIndex = 1 To TotalRecipients
                If _SiteSettings.SMTPServer <> "" Then
                    _SMSInterface.Write_SMTPEmail(AlarmMsg, _SiteSettings.Email(RecipientIndex - 1), _SiteSettings)
                Else
                    _SMSInterface.Write_WEB_EMAIL(AlarmMsg, _SiteSettings.Email(RecipientIndex - 1), _SiteSettings)
                End If
                ' The log line names the matching SMSRecipients entry rather than the email
                ' address that was used.
                _logData.Log(_SiteSettings.SMSRecipients(RecipientIndex - 1) & ":" & AlarmMsg, MODULE_NAME, TextLogger.clsLog._logLevelType.statedetail)
            Next
        End If


    End Sub

    'Binary Check
    Private Function GetBinaryReading(ByVal data As Double, ByVal NodeDetail As String) As String
        ' Turns a binary node's reading into a state word, chosen by an exact match of NodeDetail
        ' against five labels. T/F, A/I and O/O test for exactly zero, so any other value,
        ' negatives included, gives TRUE, ACTIVE or ON. O/C and C/O test for greater than zero, so
        ' 0 or a negative value gives CLOSE, and the two labels map the same way. Any other detail
        ' returns an empty string, and the caller's alarm then shows only the units.
        Dim _binaryReading As String = ""
        If NodeDetail.Contains("BINARY") Then

            Select Case NodeDetail

                Case "BINARY-T/F"
                    If data = 0 Then
                        _binaryReading = "FALSE"
                    Else
                        _binaryReading = "TRUE"
                    End If
                Case "BINARY-A/I"
                    If data = 0 Then
                        _binaryReading = "INACTIVE"
                    Else
                        _binaryReading = "ACTIVE"
                    End If
                Case "BINARY-O/O"
                    If data = 0 Then
                        _binaryReading = "OFF"
                    Else
                        _binaryReading = "ON"
                    End If
                Case "BINARY-O/C"
                    If data > 0 Then
                        _binaryReading = "OPEN"
                    Else
                        _binaryReading = "CLOSE"
                    End If
                Case "BINARY-C/O"
                    If data > 0 Then
                        _binaryReading = "OPEN"
                    Else
                        _binaryReading = "CLOSE"
                    End If
            End Select


        End If
        Return _binaryReading
    End Function

    ''' <summary>
    ''' Formats the low three bytes of a device ID as four slash-separated fields: the top 3 bits
    ''' and low 5 bits of bits 16-23, then the byte at bits 8-15, then the low byte. Example:
    ''' &amp;H4A0305 has high byte 74, so 74&gt;&gt;5 = 2 and 74 And 31 = 10, then 3 and 5, giving
    ''' 2/10/3/5. Bits above 23 are ignored. On error the failure is logged and Nothing is returned.
    ''' </summary>
    Private Function GetLoRaNodeID(ByVal DeviceID As Integer) As String
        Try

            Dim sbDeiceID As New System.Text.StringBuilder
            ' Shift binds tighter than And in Visual Basic, so this is (DeviceID >> 16) And &HFF.
            Dim _hByte As Integer = DeviceID >> 16 And &HFF
            'GatewayID
            sbDeiceID.Append(((_hByte >> 5) And &H7).ToString())
            sbDeiceID.Append("/")
            'SensorProfileID
            sbDeiceID.Append((_hByte And &H1F))
            sbDeiceID.Append("/")
            'NetworkID
            Dim _mByte As Integer = DeviceID >> 8 And &HFF
            sbDeiceID.Append(_mByte.ToString())
            sbDeiceID.Append("/")
            'LastByteID
            Dim _lByte As Integer = DeviceID And &HFF
            sbDeiceID.Append(_lByte)
            Return sbDeiceID.ToString()
        Catch ex As Exception
            _logData.Log("GetLoRaNodeID() Error;" & ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Newer layout: six slash-separated fields from the same three bytes. In order: middle-byte
    ''' bits 0-2; middle bit 6 plus 1; a 14-bit number from the high byte's low 6 bits and the low
    ''' byte; middle bit 7; middle bits 3-5; the high byte's top 2 bits. Example: &amp;H81C905 has
    ''' bytes 129, 201 and 5, giving 1/2/261/1/1/2.
    ''' </summary>
    Private Function GetLoRaNodeID_NewScheme(ByVal DeviceID As Integer) As String
        Try
            Dim sbDeiceID As New System.Text.StringBuilder
            ' Each value is masked to 8 bits before it is stored in a Byte, so the fields below
            ' work on values 0 to 255.
            Dim _hByte As Byte = DeviceID >> 16 And &HFF
            Dim _mByte As Byte = DeviceID >> 8 And &HFF
            Dim _lByte As Byte = DeviceID And &HFF
            sbDeiceID.Append(_mByte And 7)
            sbDeiceID.Append("/")
            sbDeiceID.Append(((_mByte >> 6) And 1) + 1)
            sbDeiceID.Append("/")
            ' The high byte's low 6 bits times 256, plus the low byte, giving 0 to 16383; e.g. 1 *
            ' 256 + 5 = 261.
            sbDeiceID.Append(((_hByte And 63) << 8) + _lByte)
            sbDeiceID.Append("/")
            sbDeiceID.Append((_mByte >> 7))
            sbDeiceID.Append("/")
            sbDeiceID.Append((_mByte >> 3) And 7)
            sbDeiceID.Append("/")
            sbDeiceID.Append((_hByte >> 6) And 3)
            Return sbDeiceID.ToString()
        Catch ex As Exception
            ' On error the failure is logged and Nothing is returned, which concatenates into the
            ' alarm text as empty.
            _logData.Log("GetLoRaNodeID_NewScheme() Error;" & ex.Message, MODULE_NAME, TextLogger.clsLog._logLevelType.flow)
        End Try
        Return Nothing
    End Function

End Class
