' Keeps an in-memory table of sensor node settings loaded from the NodeSettings table and serves
' per-node values through indexed properties. It also queries reading tables to build SMS text and
' to find readings newer than a timestamp watermark. LoadNodeSettings fills NodeList and
' ChannelList once and sets ReadDB. The trip-flag and SMS setters write through to NodeSettings
' and clear ReadDB, so the next load call reloads. The Get*Readings functions format one reading
' into message text, the New*ReadingsReceived functions append unseen rows to a caller's list and
' advance its watermark, and the Get*NodeStatus subs read limit flags. Each database method opens
' its own connection, and all but GetWSTMReadingConditionByNodeID log failures and return instead
' of throwing.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports TextLogger


''' <summary>
''' Node IDs passed to the indexed properties are widened to the Int64 keys of NodeList. None of the
''' properties check ContainsKey, so an ID with no entry makes any of them throw
''' KeyNotFoundException.
''' </summary>
Public Class NodeInfoClass
    ''' <summary>
    ''' Per-node settings held by value in NodeList. A structure read from the dictionary is a copy,
    ''' so every setter below reads the entry, changes the copy and stores it back. Without that
    ''' final assignment the change would be lost.
    ''' </summary>
    Public Structure NodeStructure
        Public Description As String
        Public Units As String
        ''' <summary>
        ''' UCL and LCL hold plain limits for most nodes. For nodes whose limits the load query
        ''' casts to DECIMAL, they hold packed whole numbers that UCL_Humidity, UCL_Temperature and
        ''' their LCL counterparts unpack.
        ''' </summary>
        Public UCL As Double
        Public LCL As Double
        Public UCL_Tripped As Boolean
        Public LCL_Tripped As Boolean
        Public UCL_Humidity_Tripped As Boolean
        Public LCL_Humidity_Tripped As Boolean
        Public UCL_Temperature_Tripped As Boolean
        Public LCL_Temperature_Tripped As Boolean
        ''' <summary>
        ''' These four are Shared, so one value is common to every NodeStructure. They are not part
        ''' of the per-node entries copied in and out of NodeList.
        ''' </summary>
        Public Shared Property Static_UCL_Humidity_Tripped As Boolean = False
        Public Shared Property Static_LCL_Humidity_Tripped As Boolean = False
        Public Shared Property Static_UCL_Temperature_Tripped As Boolean = False
        Public Shared Property Static_LCL_Temperature_Tripped As Boolean = False
        Public Battery_Tripped As Boolean
        Public SMS_Enabled As Boolean
        Public MaxValue As Double
        Public MinValue As Double
        Public NodeActive As Boolean
        ''' <summary>
        ''' Packs two 16-bit counts. Excursion_Limit_Humidity reads the low half and
        ''' Excursion_Limit_Temerature reads the high half.
        ''' </summary>
        Public Excursion_Limit As Integer
        Public Excursion_Counter As Integer
        Public Excursion_Counter_Second As Integer
        Public Excursion_Time As DateTime
        ''' <summary>
        ''' Loaded from the DeviceID column, or from the node's own ID when that column is null.
        ''' </summary>
        Public DeviceID As Long
        Public NodeDetail As String
        ''' <summary>
        ''' Never assigned by LoadNodeSettings; it changes only through the default TSCounter
        ''' property.
        ''' </summary>
        Public TSCounter As DateTime
        Public DeviceType As String
        Public DeviceDetail As String
    End Structure

    ''' <summary>
    ''' One readings_engValue row as returned by NewReadingsReceived. Timestamp keeps the style-21
    ''' text produced by the query.
    ''' </summary>
    Structure NodeData
        Dim NodeID As Integer
        Dim Reading As Double
        Dim Timestamp As String
        Dim UCLAlarm As Boolean
        Dim LCLAlarm As Boolean
    End Structure

    ''' <summary>
    ''' One normalised row from the three-table union in NewWTRReadingsReceived. Data1 to Data3 are
    ''' the numeric channels and Data4 is text. Condition and a non-zero DeviceID come only from the
    ''' WSTM source; the other sources supply an empty Condition and a DeviceID of 0.
    ''' </summary>
    Structure MultiChannelNodeData
        Dim NodeID As Integer
        Dim Timestamp As String
        Dim Data1 As Double
        Dim Data2 As Double
        Dim Data3 As Double
        Dim Data4 As String
        Dim Condition As String
        Dim DeviceID As Integer
    End Structure

    ''' <summary>
    ''' Maps a device key to the number of node rows loaded for it. It is rebuilt on each actual
    ''' load and read by GetChannelCountForNode.
    ''' </summary>
    Private ChannelList As New Dictionary(Of Int64, Int32)
    ''' <summary>
    ''' Maps node ID to settings. LoadNodeSettings adds or overwrites entries but never removes them
    ''' here, so a node dropped from the database keeps its last values.
    ''' </summary>
    Public NodeList As New Dictionary(Of Int64, NodeStructure)
    ''' <summary>
    ''' Read once when the instance is created, so a changed setting takes effect only in a new
    ''' instance.
    ''' </summary>
    Private ConnectionString As String = My.Settings.ConnectionString
    ''' <summary>
    ''' Passed with every log entry to tag its source.
    ''' </summary>
    Private Const MODULE_NAME As String = "NodeInfoClass"
    ''' <summary>
    ''' Set to True after a complete load, and LoadNodeSettings returns at once while it stays True.
    ''' The write-through helpers clear it, and a caller can also clear it to force a reload.
    ''' </summary>
    Public ReadDB As Boolean = False

    ''' <summary>
    ''' Default property, so instance(nodeId) reads or sets this counter. Setting it on a node whose
    ''' NodeActive is False does nothing.
    ''' </summary>
    Default Public Property TSCounter(ByVal NodeID As Integer) As DateTime
        Get
            If NodeList(NodeID).NodeActive Then
                Return NodeList(NodeID).TSCounter
            Else
                Return "Inactive Node"
            End If
        End Get
        Set(ByVal value As DateTime)
            If NodeList(NodeID).NodeActive Then
                Dim ns As NodeStructure = NodeList(NodeID)
                ns.TSCounter = value
                NodeList(NodeID) = ns
            End If
        End Set
    End Property

    ''' <summary>
    ''' Description, DeviceType and NodeDetail return the text Inactive Node for nodes whose
    ''' NodeActive is False. LoadNodeSettings sets NodeActive to True for every row it reads.
    ''' </summary>
    Public Property Description(ByVal NodeID As Integer) As String
        Get
            If NodeList(NodeID).NodeActive Then
                Return NodeList(NodeID).Description
            Else
                Return "Inactive Node"
            End If
        End Get
        Set(ByVal value As String)
            If NodeList(NodeID).NodeActive Then
                Dim ns As NodeStructure = NodeList(NodeID)
                ns.Description = value
                NodeList(NodeID) = ns
            End If
        End Set
    End Property

    Public Property DeviceType(ByVal NodeID As Integer) As String
        Get
            If NodeList(NodeID).NodeActive Then
                Return NodeList(NodeID).DeviceType
            Else
                Return "Inactive Node"
            End If
        End Get
        Set(ByVal value As String)
            If NodeList(NodeID).NodeActive Then
                Dim ns As NodeStructure = NodeList(NodeID)
                ns.DeviceType = value
                NodeList(NodeID) = ns
            End If
        End Set
    End Property

    Public Property Units(ByVal NodeID As Integer) As String
        Get
            If NodeList(NodeID).NodeActive Then
                Return NodeList(NodeID).Units
            Else
                Return "Inactive Node"
            End If
        End Get
        Set(ByVal value As String)
            ' Unlike the Description setter, this one writes Units whether or not the node is
            ' active.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.Units = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property UCL_Tripped(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).UCL_Tripped
        End Get
        Set(ByVal value As Boolean)
            ' Order matters here. The in-memory flag is updated first, then
            ' UpdateNodeSetting_Tripped writes UCL_Tripped to NodeSettings and clears ReadDB, so a
            ' later LoadNodeSettings rereads the stored value. A failed write is only logged,
            ' which leaves memory and database holding different values.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.UCL_Tripped = value
            NodeList(NodeID) = ns
            UpdateNodeSetting_Tripped(NodeID, "UCL", value)
        End Set
    End Property

    Public Property UCL_Humidity_Tripped(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).UCL_Humidity_Tripped
        End Get
        Set(ByVal value As Boolean)
            ' The humidity and temperature trip flags live only in memory. No database write
            ' follows, and LoadNodeSettings carries them across reloads.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.UCL_Humidity_Tripped = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property UCL_Temperature_Tripped(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).UCL_Temperature_Tripped
        End Get
        Set(ByVal value As Boolean)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.UCL_Temperature_Tripped = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property Battery_Tripped(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).Battery_Tripped
        End Get
        Set(ByVal value As Boolean)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.Battery_Tripped = value
            NodeList(NodeID) = ns

            ' Persists to the BATT_Tripped column, which LoadNodeSettings reads back into
            ' Battery_Tripped.
            UpdateNodeSetting_Tripped(NodeID, "BATT", value)
        End Set
    End Property

    ''' <summary>
    ''' Sets both the LCL and UCL trip flags on four consecutive node IDs, NodeID to NodeID + 3, in
    ''' memory and in the database. For NodeID 40 it touches nodes 40, 41, 42 and 43 and issues
    ''' eight updates. A missing ID throws KeyNotFoundException part way through, after the lower
    ''' IDs have already been changed.
    ''' </summary>
    Public Sub ResetWTRAlarm(ByVal NodeID As Integer, ByVal Value As Boolean)
        Dim i As Integer = 0
        For i = 0 To 3
            Dim ns As NodeStructure = NodeList(NodeID + i)
            ns.LCL_Tripped = Value
            ns.UCL_Tripped = Value
            NodeList(NodeID + i) = ns

            UpdateNodeSetting_Tripped(NodeID + i, "LCL", Value)
            UpdateNodeSetting_Tripped(NodeID + i, "UCL", Value)
        Next
    End Sub

    Public Property LCL_Tripped(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).LCL_Tripped
        End Get
        Set(ByVal value As Boolean)
            ' Uses the same write-through order as UCL_Tripped, against the LCL_Tripped column.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.LCL_Tripped = value
            NodeList(NodeID) = ns
            UpdateNodeSetting_Tripped(NodeID, "LCL", value)
        End Set
    End Property

    Public Property LCL_Humidity_Tripped(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).LCL_Humidity_Tripped
        End Get
        Set(ByVal value As Boolean)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.LCL_Humidity_Tripped = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property LCL_Temperature_Tripped(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).LCL_Temperature_Tripped
        End Get
        Set(ByVal value As Boolean)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.LCL_Temperature_Tripped = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property SMS_Enabled(ByVal NodeID As Integer) As Boolean
        Get
            Return NodeList(NodeID).SMS_Enabled
        End Get
        Set(ByVal value As Boolean)
            ' The in-memory flag is set first; UpdateNodeSetting_SMS then writes SMSAlarm and
            ' clears ReadDB.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.SMS_Enabled = value
            NodeList(NodeID) = ns
            UpdateNodeSetting_SMS(NodeID, value)
        End Set
    End Property

    Public Property Excursion_Limit(ByVal NodeID As Integer) As Integer
        Get
            Return NodeList(NodeID).Excursion_Limit
        End Get
        Set(ByVal value As Integer)
            ' Changes memory only and leaves ReadDB untouched. The next actual LoadNodeSettings
            ' replaces this value with the stored column.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.Excursion_Limit = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public ReadOnly Property Excursion_Limit_Humidity(ByVal NodeID As Integer) As Integer
        Get
            ' Returns the low 16 bits of Excursion_Limit. A stored 196613 (hex 30005) gives 5.
            Return NodeList(NodeID).Excursion_Limit And &HFFFF
        End Get
    End Property

    Public ReadOnly Property Excursion_Limit_Temerature(ByVal NodeID As Integer) As Integer
        Get
            ' Returns the high 16 bits: 196613 shifted right by 16 gives 3. Integer >> is
            ' arithmetic, so the mask keeps the result in 0 to 65535 even for a negative stored
            ' value.
            Return (NodeList(NodeID).Excursion_Limit >> 16) And &HFFFF
        End Get
    End Property

    Public Property Excursion_Counter(ByVal NodeID As Integer) As Integer
        Get
            Return NodeList(NodeID).Excursion_Counter
        End Get
        Set(ByVal value As Integer)
            ' The two counters and Excursion_Time are memory-only and are never written to or read
            ' from the database.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.Excursion_Counter = value
            NodeList(NodeID) = ns
        End Set
    End Property
    Public Property Excursion_Counter_Second(ByVal NodeID As Integer) As Integer
        Get
            Return NodeList(NodeID).Excursion_Counter_Second
        End Get
        Set(ByVal value As Integer)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.Excursion_Counter_Second = value
            NodeList(NodeID) = ns
        End Set
    End Property

    ''' <summary>
    ''' Time of the first excursion of the current run of excursions (in memory only).
    ''' </summary>
    Public Property Excursion_Time(ByVal NodeID As Integer) As DateTime
        Get
            Return NodeList(NodeID).Excursion_Time
        End Get
        Set(ByVal value As DateTime)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.Excursion_Time = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property MaxValue(ByVal NodeID As Integer) As Double
        Get
            Return NodeList(NodeID).MaxValue
        End Get
        Set(ByVal value As Double)
            ' The MaxValue, MinValue, UCL, LCL, DeviceID and NodeDetail setters change memory
            ' only. The next actual LoadNodeSettings overwrites them from the database.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.MaxValue = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property MinValue(ByVal NodeID As Integer) As Double
        Get
            Return NodeList(NodeID).MinValue
        End Get
        Set(ByVal value As Double)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.MinValue = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property UCL(ByVal NodeID As Integer) As Double
        Get
            Return NodeList(NodeID).UCL
        End Get
        Set(ByVal value As Double)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.UCL = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property LCL(ByVal NodeID As Integer) As Double
        Get
            Return NodeList(NodeID).LCL
        End Get
        Set(ByVal value As Double)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.LCL = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public ReadOnly Property UCL_Humidity(ByVal NodeID As Integer) As Double
        Get
            ' Converts the stored limit to Int64, which rounds any fraction, and keeps the low 8
            ' bits. A packed limit of 64050 (hex FA32) gives 50.
            Return CType(NodeList(NodeID).UCL, Int64) And &HFF
        End Get
    End Property

    Public ReadOnly Property LCL_Humidity(ByVal NodeID As Integer) As Double
        Get
            Return CType(NodeList(NodeID).LCL, Int64) And &HFF
        End Get
    End Property

    Public ReadOnly Property UCL_Temperature(ByVal NodeID As Integer) As Double
        Get
            Dim tmp As Decimal
            ' Values up to 100 are treated as plain limits and returned unchanged. The unpacking
            ' below runs only for values above 100.
            If NodeList(NodeID).UCL <= 100 Then
                Return NodeList(NodeID).UCL
            Else
                ' Drops the low byte. With UCL 64050 (hex FA32) the shift gives 250, which stays
                ' positive, divides to 25.0, and becomes 77 when Units is F or °F (32 + 25 × 1.8).
                tmp = CType(NodeList(NodeID).UCL, Int64) >> 8
                ' Shifted values at or above &H8000 are treated as below zero by subtracting
                ' &H10000 before the divide by 10.
                tmp = IIf(tmp < &H8000, tmp, tmp - &H10000)
                ' Negative example: UCL 16764466 (hex FFCE32) shifts to 65486, which becomes -50
                ' after the subtraction and -5.0 after this divide.
                tmp = tmp / 10
                ' Only the exact Units strings F and °F trigger the conversion. Any other text
                ' returns the unconverted tenths result.
                If NodeList(NodeID).Units = "F" OrElse NodeList(NodeID).Units = "°F" Then
                    tmp = CType(32 + CType(tmp, Double) * 1.8, Decimal)
                End If
                Return tmp
            End If
        End Get
    End Property

    Public ReadOnly Property LCL_Temperature(ByVal NodeID As Integer) As Double
        Get
            Dim tmp As Decimal
            ' Applies the same cut-off at 100, byte shift, sign handling and unit conversion as
            ' UCL_Temperature, this time to LCL.
            If NodeList(NodeID).LCL <= 100 Then
                Return NodeList(NodeID).LCL

            Else
                tmp = CType(NodeList(NodeID).LCL, Int64) >> 8
                tmp = IIf(tmp < &H8000, tmp, tmp - &H10000)
                tmp = tmp / 10
                If NodeList(NodeID).Units = "F" OrElse NodeList(NodeID).Units = "°F" Then
                    tmp = CType(32 + CType(tmp, Double) * 1.8, Decimal)
                End If
                Return tmp
            End If
        End Get
    End Property

    Public Property DeviceID(ByVal NodeID As Integer) As Long
        Get
            Return NodeList(NodeID).DeviceID
        End Get
        Set(ByVal value As Long)
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.DeviceID = value
            NodeList(NodeID) = ns
        End Set
    End Property

    Public Property NodeDetail(ByVal NodeID As Integer) As String
        Get
            If NodeList(NodeID).NodeActive Then
                Return NodeList(NodeID).NodeDetail
            Else
                Return "Inactive Node"
            End If
        End Get
        Set(ByVal value As String)
            ' Writes whether or not the node is active. The getter's Inactive Node text never
            ' contains BINARY, so GetReadings formats inactive nodes as numbers.
            Dim ns As NodeStructure = NodeList(NodeID)
            ns.NodeDetail = value
            NodeList(NodeID) = ns
        End Set
    End Property

    ''' <summary>
    ''' Duration is in hours. When it is non-zero, the query returns the earliest reading at or
    ''' after that many hours ago (ascending order), not the latest. Zero returns the most recent
    ''' reading. Any failure is logged, and the result is then just "TALVITRA - ".
    ''' </summary>
    Public Function GetReadings(ByVal NodeID As Integer, ByVal Duration As Double) As String
        _logData.Log("Enter GetReadings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim readingData As String = ""
        Dim cmdTextLastEngValue As String = ""
        If Duration <> 0 Then
            ' The s format gives a sortable local date and time with a T separator, compared
            ' against Timestamp as text. A Duration of 2 selects the first reading at or after two
            ' hours before now.
            Dim desiredTime As String = Now.AddHours(-Duration).ToString("s")
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, reading, Timestamp FROM Readings_EngValue WHERE (Timestamp >= '" & desiredTime & "') AND (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp]"
        Else
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, reading, Timestamp FROM Readings_EngValue WHERE (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp] DESC"
        End If
        Try
            ' Each call opens its own connection. The Using block disposes it even on paths that
            ' skip the explicit Close.
            Using Connection = New SqlConnection(ConnectionString)
                Connection.Open()
                Dim command As New SqlCommand(cmdTextLastEngValue, Connection)
                Dim reader As SqlDataReader = command.ExecuteReader
                Dim displayReading As String = ""
                If reader.Read Then
                    ' NodeList must hold NodeID; otherwise KeyNotFoundException is caught below
                    ' and only the prefix is returned.
                    Dim devDetail As String = NodeDetail(NodeID)
                    Dim reading As Double = reader(1)

                    ' Binary nodes map 0 to the first word and any other value to the second. A
                    ' detail that contains BINARY but matches none of the three cases leaves
                    ' displayReading empty, so the message shows only the units.
                    If devDetail.Contains("BINARY") Then
                        Select Case devDetail
                            Case "BINARY-T/F"
                                If reading = 0 Then
                                    displayReading = "FALSE"
                                Else
                                    displayReading = "TRUE"
                                End If
                            Case "BINARY-A/I"
                                If reading = 0 Then
                                    displayReading = "INACTIVE"
                                Else
                                    displayReading = "ACTIVE"
                                End If
                            Case "BINARY-O/O"
                                If reading = 0 Then
                                    displayReading = "OFF"
                                Else
                                    displayReading = "ON"

                                End If
                        End Select
                    Else
                        ' Non-binary readings are rounded to one decimal with Math.Round's default
                        ' midpoint rule, which rounds to even, so 21.25 shows as 21.2.
                        displayReading = Convert.ToString(Math.Round(reader(1), 1))
                    End If
                    ' The layout is the description, a line break, the value with units appended
                    ' directly, a comma and space, the database timestamp and a final line break.
                    readingData = Description(NodeID) & ":" & vbNewLine & displayReading & Units(NodeID) & ", " & Convert.ToString(reader(2)) & vbNewLine
                    Connection.Close()
                Else
                    ' When no row is found, the result is the description plus No data available,
                    ' with no trailing line break.
                    readingData = Description(NodeID) & ":" & vbNewLine & "No data available"
                End If
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetReadings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        ' The prefix is added even when readingData is still empty after an error.
        Return "TALVITRA - " & readingData
    End Function

    ''' <summary>
    ''' Formats one row of WTRReadings_EngValue for a group of consecutive nodes. NodeID supplies
    ''' the description and first unit, and NodeID + 1 and NodeID + 2 supply the next units. NodeID
    ''' + 3 must also be in NodeList because its NodeDetail is read; otherwise the lookup fails and
    ''' only the prefix is returned.
    ''' </summary>
    Public Function GetWTRReadings(ByVal NodeID As Integer, ByVal Duration As Double) As String
        _logData.Log("Enter GetWTRReadings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim strBuilder As New StringBuilder
        Dim cmdTextLastEngValue As String = ""
        Dim readingData As String = ""
        Dim readingData2 As Double
        Dim readingData1 As Double
        Dim readingData3 As Double
        Dim readingData4 As Double
        Dim readingData6 As String = ""
        If Duration <> 0 Then
            Dim desiredTime As String = Now.AddHours(-Duration).ToString("s")
            ' Handles Duration as GetReadings does: a non-zero value picks the earliest row at or
            ' after that many hours ago, and zero picks the newest row.
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, Reading1, Reading2, Reading5, Reading4, Timestamp FROM WTRReadings_EngValue WHERE (Timestamp >= '" & desiredTime & "') AND (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp]"
        Else
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, Reading1, Reading2, Reading5, Reading4, Timestamp FROM WTRReadings_EngValue WHERE (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp] DESC"
        End If
        Try
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdTextLastEngValue, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then

                    Dim readingData5 As String = NodeDetail(NodeID + 3)
                    ' Column positions follow the SELECT: 1 is Reading1, 2 is Reading2, 3 is
                    ' Reading5 and 4 is Reading4. A null in any of these fails its conversion,
                    ' which is logged; nothing has been appended yet at that point, so only the
                    ' prefix is returned.
                    readingData1 = SQLDataReader(1)
                    readingData2 = SQLDataReader(2)
                    readingData3 = SQLDataReader(3)
                    ' Reading4 is shown as text after Door Switch, without units.
                    readingData6 = CType(SQLDataReader(4), String)
                    strBuilder.Append(Description(NodeID) & ":" & vbNewLine)
                    ' Each channel line ends with a colon and a line break, and its units come
                    ' from the matching consecutive node entry.
                    strBuilder.Append("LowStage Current-" & CType(readingData1, String) & Units(NodeID) & ":" & vbNewLine)
                    strBuilder.Append("HighStage Current-" & CType(readingData2, String) & Units(NodeID + 1) & ":" & vbNewLine)
                    strBuilder.Append("Freezer Temperature-" & CType(readingData3, String) & Units(NodeID + 2) & ":" & vbNewLine)
                    strBuilder.Append("Door Switch-" & CType(readingData6, String) & vbNewLine)
                    SQLConnection.Close()
                Else
                    strBuilder.Append(Description(NodeID) & ":" & vbNewLine & "No data available")
                End If

            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetWTRReadings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Return "WTR - " & strBuilder.ToString
    End Function

    ''' <summary>
    ''' Follows the GetWTRReadings pattern over WTR2Readings_EngValue. It prints Reading3, Reading4
    ''' and Reading5 as inlet, outlet and delta temperature, with units from NodeID to NodeID + 2,
    ''' and NodeID + 3 must also exist in NodeList.
    ''' </summary>
    Public Function GetWTR2Readings(ByVal NodeID As Integer, ByVal Duration As Double) As String
        _logData.Log("Enter GetWTR2Readings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim strBuilder As New StringBuilder
        Dim cmdTextLastEngValue As String = ""
        Dim readingData As String = ""
        Dim readingData2 As Double
        Dim readingData1 As Double
        Dim readingData3 As Double
        Dim readingData4 As Double
        If Duration <> 0 Then
            Dim desiredTime As String = Now.AddHours(-Duration).ToString("s")
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, Reading3, Reading4, Reading5, Timestamp FROM WTR2Readings_EngValue WHERE (Timestamp >= '" & desiredTime & "') AND (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp]"
        Else
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, Reading3, Reading4, Reading5, Timestamp FROM WTR2Readings_EngValue WHERE (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp] DESC"
        End If
        Try
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdTextLastEngValue, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then

                    Dim readingData5 As String = NodeDetail(NodeID + 3)
                    readingData1 = SQLDataReader(1)
                    readingData2 = SQLDataReader(2)
                    readingData3 = SQLDataReader(3)
                    strBuilder.Append(Description(NodeID) & ":" & vbNewLine)
                    strBuilder.Append("Inlet Temp-" & CType(readingData1, String) & Units(NodeID) & ":" & vbNewLine)
                    strBuilder.Append("Outlet Temp-" & CType(readingData2, String) & Units(NodeID + 1) & ":" & vbNewLine)
                    ' The last line has no trailing colon or line break.
                    strBuilder.Append("Delta Temp-" & CType(readingData3, String) & Units(NodeID + 2))
                    SQLConnection.Close()
                Else
                    strBuilder.Append(Description(NodeID) & ":" & vbNewLine & "No data available")
                End If

            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetWTR2Readings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Return "WTR - " & strBuilder.ToString
    End Function

    ''' <summary>
    ''' Follows the same pattern over WTRUPSReadings_EngValue for three channels. Only Reading3 is
    ''' null-checked and shown as 0; a null Reading1 or Reading2 fails its conversion, and only the
    ''' prefix is returned. The found case prints no description line, while the no-data case does.
    ''' </summary>
    Public Function GetWTRUPS_Readings(ByVal NodeID As Integer, ByVal Duration As Double) As String
        _logData.Log("Enter GetWTRUPS_Readings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim strBuilder As New StringBuilder
        Dim cmdTextLastEngValue As String = ""
        Dim readingData7 As String = ""
        Dim readingData1 As Double
        Dim readingData2 As Double
        Dim readingData3 As Double
        If Duration <> 0 Then
            Dim desiredTime As String = Now.AddHours(-Duration).ToString("s")
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, Reading1, Reading2, Reading3, Timestamp FROM WTRUPSReadings_EngValue WHERE (Timestamp >= '" & desiredTime & "') AND (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp]"
        Else
            cmdTextLastEngValue = "SELECT TOP 1 NodeID, Reading1, Reading2, Reading3, Timestamp FROM WTRUPSReadings_EngValue WHERE (NodeID = " & Convert.ToString(NodeID) & ") ORDER BY [Timestamp] DESC"
        End If

        Try
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdTextLastEngValue, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then

                    Dim readingData5 As String = NodeDetail(NodeID + 3)
                    readingData1 = SQLDataReader(1)
                    readingData2 = SQLDataReader(2)
                    If SQLDataReader(3) Is DBNull.Value Then
                        readingData3 = 0
                    Else
                        readingData3 = SQLDataReader(3)
                    End If

                    ' A space separates value and units here, unlike in the other readers.
                    strBuilder.Append("Voltage- " & CType(readingData1, String) & " " & Units(NodeID) & ":" & vbNewLine)
                    strBuilder.Append("Temperature- " & CType(readingData2, String) & " " & Units(NodeID + 1) & ":" & vbNewLine)
                    strBuilder.Append("Resistance- " & CType(readingData3, String) & " " & Units(NodeID + 2))
                    SQLConnection.Close()
                Else
                    strBuilder.Append(Description(NodeID) & ":" & vbNewLine & "No data available")
                End If

            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetWTRUPS_Readings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Return "WTR - " & strBuilder.ToString
    End Function

    ''' <summary>
    ''' Appends every readings_engValue row newer than the watermark ReadingTS to NodeDataList, in
    ''' timestamp order. It then moves ReadingTS to the last row's timestamp text, so the next call
    ''' continues from there. Returns True when at least one row was read. The list is never cleared
    ''' here, so the caller decides when to empty it.
    ''' </summary>
    Public Function NewReadingsReceived(ByRef ReadingTS As String, ByRef NodeDataList As List(Of NodeData)) As Boolean
        _logData.Log("enter NewReadingsReceived()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim ReadingsReceived As Boolean = False
        Dim cmdTextLastEngValue As String = ""
        ' SMS_POLL_TIME is divided by 1000 and used as seconds, so a value of 60000 looks back 60
        ' seconds from the server clock.
        If ReadingTS = "" Then
            ' initialize to the SMS Polling Time
            cmdTextLastEngValue = "SELECT NodeID, Reading, Convert(varchar, [Timestamp], 21) as ts, [Above UCL], [Below LCL]" & _
                                  " from readings_engValue" & _
                                  " Where [Timestamp] > DateAdd(second,-" & SMS_POLL_TIME / 1000 & ", getdate()) ORDER BY [Timestamp]"

        Else

            ' Later calls pass the watermark as a parameter and use strict greater-than. The row
            ' that set the watermark is therefore not returned again, and neither is any row
            ' stored later with exactly the same timestamp.
            cmdTextLastEngValue = "SELECT NodeID, Reading, Convert(varchar, [Timestamp], 21) as ts, [Above UCL], [Below LCL]" & _
                                  " from readings_engValue" & _
                                  " Where [Timestamp] >@ReadingTS ORDER BY [Timestamp]"
        End If
        Try
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdTextLastEngValue, SQLConnection)
                If ReadingTS <> "" Then
                    SQLCommand.Parameters.AddWithValue("@ReadingTS", ReadingTS)
                End If
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                While SQLDataReader.Read
                    If Not ReadingsReceived Then
                        ReadingsReceived = True
                    End If
                    ' Rows arrive in ascending order, so after the loop ReadingTS holds the newest
                    ' timestamp read. Style 21 text keeps milliseconds, so the next comparison is
                    ' made at that precision.
                    ReadingTS = SQLDataReader(2)
                    Dim PacketData As New NodeData
                    PacketData.NodeID = SQLDataReader(0)
                    PacketData.Reading = SQLDataReader(1)
                    PacketData.Timestamp = CType(SQLDataReader(2), String)
                    ' An alarm column counts as set when its text contains true in any letter
                    ' case. Null or any other text gives False.
                    If SQLDataReader(3) Is DBNull.Value Then
                        PacketData.UCLAlarm = False
                    Else
                        PacketData.UCLAlarm = SQLDataReader(3).ToString.ToLower().Contains("true")
                    End If
                    If SQLDataReader(4) Is DBNull.Value Then
                        PacketData.LCLAlarm = False
                    Else
                        PacketData.LCLAlarm = SQLDataReader(4).ToString.ToLower().Contains("true")
                    End If
                    NodeDataList.Add(PacketData)
                    _logData.Log("Received New Reading at " & SQLDataReader(2) & " for Node " & SQLDataReader(0) & " with data " & SQLDataReader(1), MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
                End While
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            ' If an error stops the loop, rows already added stay in the list and ReadingTS points
            ' at the last of them.
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit NewReadingsReceived()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)

        Return ReadingsReceived
    End Function

    ''' <summary>
    ''' Uses the same watermark scheme as NewReadingsReceived over a union of the WSTM, WFM and UPS
    ''' reading tables. Each branch is filtered by the node's DeviceDetail in NodeSettings. One
    ''' watermark covers all three sources, so a row from any source advances it for the others.
    ''' </summary>
    Public Function NewWTRReadingsReceived(ByRef ReadingTS_WTR As String, ByRef MultiChannelNodeDataList As List(Of MultiChannelNodeData)) As Boolean
        _logData.Log("enter NewWTRReadingsReceived()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim ReadingsReceived As Boolean = False
        Dim cmdTextLastEngValue As String = ""
        ' Each branch maps its columns onto the same eight positions: node, timestamp text, three
        ' numbers, a text value, condition and device ID.
        If ReadingTS_WTR = "" Then
            ' initialize to the SMS Polling Time
            cmdTextLastEngValue = "select WSTM.NodeID, Convert(varchar, [Timestamp], 21) as ts, WSTM.InletTemp as Data1, WSTM.OutletTemp as Data2, WSTM.DeltaTemp as Data3, '' as Data4, WSTM.Condition, WSTM.DeviceID" & _
                                    " from WSTMReadings_EngValue WSTM JOIN NodeSettings NS on WSTM.NodeID = NS.NodeID" & _
                                    " where NS.DeviceDetail = 'WSTM' AND [Timestamp] > DateAdd(second,-" & SMS_POLL_TIME / 1000 & ", getdate())" & _
                                  " UNION" & _
                                    " select WFM.NodeID, Convert(varchar, [Timestamp], 21) as ts, WFM.Reading1, WFM.Reading2, WFM.Reading5, WFM.Reading4, '', 0" & _
                                    " from WTRReadings_EngValue WFM JOIN NodeSettings NS on WFM.NodeID = NS.NodeID" & _
                                    " where NS.DeviceDetail = 'WFM' AND [Timestamp] > DateAdd(second,-" & SMS_POLL_TIME / 1000 & ", getdate())" & _
                                  " UNION" & _
                                    " select WBM.NodeID, Convert(varchar, [Timestamp], 21) as ts, WBM.Reading1, WBM.Reading2, WBM.Reading3, '', '', 0" & _
                                    " from WTRUPSReadings_EngValue WBM JOIN NodeSettings NS on WBM.NodeID = NS.NodeID" & _
                                    " where NS.DeviceDetail = 'UPS' AND [Timestamp] > DateAdd(second,-" & SMS_POLL_TIME / 1000 & ", getdate())" & _
                                    " ORDER BY ts"
        Else
            ' UNION, not UNION ALL, is used, so identical rows across branches collapse into one.
            ' ORDER BY ts sorts the style-21 text, which is year-first and fixed width, so text
            ' order matches time order.
            cmdTextLastEngValue = "select WSTM.NodeID, Convert(varchar, [Timestamp], 21) as ts, WSTM.InletTemp as Data1, WSTM.OutletTemp as Data2, WSTM.DeltaTemp as Data3, '' as Data4, WSTM.Condition, WSTM.DeviceID" & _
                                    " from WSTMReadings_EngValue WSTM JOIN NodeSettings NS on WSTM.NodeID = NS.NodeID" & _
                                    " where NS.DeviceDetail = 'WSTM' AND [Timestamp] >@ReadingTS_WTR" & _
                                  " UNION" & _
                                    " select WFM.NodeID, Convert(varchar, [Timestamp], 21) as ts, WFM.Reading1, WFM.Reading2, WFM.Reading5, WFM.Reading4, '', 0" & _
                                    " from WTRReadings_EngValue WFM JOIN NodeSettings NS on WFM.NodeID = NS.NodeID" & _
                                    " where NS.DeviceDetail = 'WFM' AND [Timestamp] >@ReadingTS_WTR" & _
                                  " UNION" & _
                                    " select WBM.NodeID, Convert(varchar, [Timestamp], 21) as ts, WBM.Reading1, WBM.Reading2, WBM.Reading3, '', '', 0" & _
                                    " from WTRUPSReadings_EngValue WBM JOIN NodeSettings NS on WBM.NodeID = NS.NodeID" & _
                                    " where NS.DeviceDetail = 'UPS' AND [Timestamp] >@ReadingTS_WTR" & _
                                    " ORDER BY ts"

        End If
        Try
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdTextLastEngValue, SQLConnection)
                If ReadingTS_WTR <> "" Then
                    SQLCommand.Parameters.AddWithValue("@ReadingTS_WTR", ReadingTS_WTR)
                End If
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                While SQLDataReader.Read
                    If Not ReadingsReceived Then
                        ReadingsReceived = True
                    End If
                    ' This is the watermark handed back to the caller; it ends at the newest row
                    ' read.
                    ReadingTS_WTR = SQLDataReader(1)
                    Dim PacketData As New MultiChannelNodeData
                    PacketData.NodeID = SQLDataReader(0)
                    PacketData.Timestamp = CType(SQLDataReader(1), String)
                    ' Null numbers become 0 and null text becomes empty, so a partly empty row is
                    ' still reported.
                    If SQLDataReader(2) Is DBNull.Value Then
                        PacketData.Data1 = 0
                    Else
                        PacketData.Data1 = SQLDataReader(2)
                    End If
                    If SQLDataReader(3) Is DBNull.Value Then
                        PacketData.Data2 = 0
                    Else
                        PacketData.Data2 = SQLDataReader(3)
                    End If
                    If SQLDataReader(4) Is DBNull.Value Then
                        PacketData.Data3 = 0
                    Else
                        PacketData.Data3 = SQLDataReader(4)
                    End If

                    If SQLDataReader(5) Is DBNull.Value Then
                        PacketData.Data4 = ""
                    Else
                        PacketData.Data4 = SQLDataReader(5)
                    End If

                    If SQLDataReader(6) Is DBNull.Value Then
                        PacketData.Condition = ""
                    Else
                        PacketData.Condition = SQLDataReader(6)
                    End If

                    ' Only a null device column falls back to the node ID. The WFM and UPS
                    ' branches select a literal 0, so their rows carry DeviceID 0.
                    If SQLDataReader(7) Is DBNull.Value Then
                        PacketData.DeviceID = SQLDataReader(0)
                    Else
                        PacketData.DeviceID = SQLDataReader(7)
                    End If

                    MultiChannelNodeDataList.Add(PacketData)

                    _logData.Log("Received New Reading at " & SQLDataReader(1) & " for Node " & SQLDataReader(0) & " with data " & SQLDataReader(2) & ", " & SQLDataReader(3) & ", " & SQLDataReader(4) & ", " & SQLDataReader(5), MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
                End While
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit NewWTRReadingsReceived()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)

        Return ReadingsReceived
    End Function

    ''' <summary>
    ''' Reads the battery status stored for the node at exactly timestamp TS. It returns 100 when no
    ''' row matches or when the query fails, the same value a stored 100 would give.
    ''' </summary>
    Public Function GetBatteryStatus(ByVal TS As String, ByVal nodeid As Integer) As Integer
        _logData.Log("enter GetBatteryStatus()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim cmdTextLastEngValue As String = "SELECT BatteryStatus from WGRWIFINode_status_and_health WHERE [Timestamp] = @TS AND NodeID = " & CType(nodeid, String)
        Dim Status As Integer = 100
        Try
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdTextLastEngValue, SQLConnection)
                ' If() replaces a Nothing TS with an empty string, so AddWithValue always receives
                ' a value.
                SQLCommand.Parameters.AddWithValue("@TS", If(TS, ""))
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then
                    Status = SQLDataReader(0)
                End If
                SQLDataReader.Close()
                SQLCommand.Dispose()
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try

        _logData.Log("exit GetBatteryStatus()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Return Status
    End Function


    ''' <summary>
    ''' Looks up the newest WSTMReadings_EngValue row whose DeviceID equals the nodeid argument and
    ''' returns its fields through the ByRef parameters. On a hit, nodeid is replaced by the row's
    ''' DeviceID and TS, condition and Name are filled. With no row, nodeid becomes 0 and condition
    ''' empty, while TS and Name keep the caller's values.
    ''' </summary>
    Public Sub GetWSTMReadingConditionByNodeID(ByRef nodeid As Integer, ByRef TS As String, ByRef condition As String, ByRef Name As String)
        _logData.Log("enter GetWSTMReadingConditionByNodeID()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim cmdTextLastEngValue As String = "SELECT Top 1 DeviceID, [timestamp],InletTemp,OutletTemp,DeltaTemp,Condition,Name " & _
        " from WSTMReadings_EngValue" & _
        " where DeviceID=" & nodeid & _
        " Order by [Timestamp] DESC"

        Try
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdTextLastEngValue, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then
                    nodeid = SQLDataReader(0)
                    TS = SQLDataReader(1)
                    condition = SQLDataReader(5)
                    Name = SQLDataReader(6)
                Else
                    nodeid = 0
                    condition = ""
                End If
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
            ' Unlike the other database methods, this one logs failures and then rethrows them, so
            ' callers must handle them.
            Throw SQLExcp
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
            Throw Excp
        End Try
        _logData.Log("exit GetWSTMReadingConditionByNodeID()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Fills NodeList and ChannelList from the database and returns immediately while ReadDB is
    ''' True. ReadDB is set only after every row has been read, so a failure leaves it False and the
    ''' next call retries.
    ''' </summary>
    Public Sub LoadNodeSettings()
        _logData.Log("enter LoadNodeSettings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim cmdText As String
        Dim SQLDataReader As SqlDataReader
        Dim ns As NodeStructure
        Try
            If ReadDB Then
                Exit Sub
            End If
            ' For TALVITRA LoRa humidity nodes the limits are cast to DECIMAL. In SQL Server that
            ' defaults to scale 0, so they arrive as whole numbers, ready for the bit unpacking in
            ' UCL_Humidity and UCL_Temperature.
            cmdText = "SELECT NodeID,Description,MinValue,MaxValue,Units," &
                      "case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(UCL as Decimal)" &
                                    " else UCL end as 'UCL'," &
                      "case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(LCL as Decimal)" &
                                    " else LCL end AS 'LCL'," &
                      "SMSAlarm,LCL_Tripped,UCL_Tripped,Excursion_limit,DeviceID,NodeDetail,DeviceType,BATT_Tripped,DeviceDetail" &
                      " FROM NodeSettings" &
                      " where DeviceDetail<>'WSTM'" &
                      " UNION" &
                      " SELECT NS.NodeID,di.name,MinValue,MaxValue,NS.[Units]," &
                      "case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(UCL as Decimal)" &
                                    " else UCL end as 'UCL'," &
                      "case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(LCL as Decimal)" &
                                    " else LCL end AS 'LCL'," &
                      "AP.AlarmEnabled,NS.LCL_Tripped,NS.UCL_Tripped,AP.[ExcursionLimit],di.deviceid, NodeDetail, DeviceType, BATT_Tripped, DeviceDetail" &
                      " FROM Nodesettings NS" &
                      " JOIN DeviceInfo di on NS.DeviceID=di.DeviceID" &
                      " JOIN AlarmProfiles AP on AP.AlarmProfileID=DI.AlarmprofileID"

            ' The first half of the query takes non-WSTM rows straight from NodeSettings. The
            ' second half takes every NodeSettings row with matching DeviceInfo and AlarmProfiles
            ' rows, using the device name as description and the profile's alarm flag and
            ' excursion limit.
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()

                Dim SQLCommand As New SqlCommand(cmdText, SQLConnection)
                SQLDataReader = SQLCommand.ExecuteReader
                ' ChannelList is cleared on each load but NodeList is not. Channel counts start
                ' from zero, while node entries are updated in place.
                ChannelList.Clear()

                ' ns starts from the node's own in-memory entry, or a new one, so the fields not
                ' assigned below (TSCounter, the excursion counters and the humidity and
                ' temperature trip flags) keep that node's values across a reload.
                While SQLDataReader.Read
                    If NodeList.ContainsKey(SQLDataReader(0)) Then ns = NodeList(SQLDataReader(0)) Else ns = New NodeStructure
                    ns.Description = SQLDataReader(1)
                    ns.MinValue = SQLDataReader(2)
                    ns.MaxValue = SQLDataReader(3)
                    ns.Units = SQLDataReader(4)
                    ns.UCL = SQLDataReader(5)
                    ns.LCL = SQLDataReader(6)
                    ' Comes from SMSAlarm in the first half of the query and from the profile's
                    ' AlarmEnabled in the second.
                    ns.SMS_Enabled = SQLDataReader(7)
                    ns.LCL_Tripped = SQLDataReader(8)
                    ns.UCL_Tripped = SQLDataReader(9)
                    ns.NodeActive = True

                    ' A null limit becomes 0, so both Excursion_Limit_Humidity and
                    ' Excursion_Limit_Temerature then report 0.
                    If SQLDataReader(10) Is DBNull.Value Then
                        ns.Excursion_Limit = 0
                    Else
                        ns.Excursion_Limit = SQLDataReader(10)
                    End If

                    If SQLDataReader(11) Is DBNull.Value Then
                        ns.DeviceID = SQLDataReader(0)
                    Else
                        ns.DeviceID = SQLDataReader(11)
                    End If

                    If SQLDataReader(12) Is DBNull.Value Then
                        ns.NodeDetail = ""
                    Else
                        ns.NodeDetail = SQLDataReader(12)
                    End If

                    If SQLDataReader(13) Is DBNull.Value Then
                        ns.DeviceType = ""
                    Else
                        ns.DeviceType = SQLDataReader(13)
                    End If

                    If SQLDataReader(14) Is DBNull.Value Then
                        ns.Battery_Tripped = False
                    Else
                        ns.Battery_Tripped = SQLDataReader(14)
                    End If

                    ' The ChannelList key follows the same rule as ns.DeviceID: the device column,
                    ' or the node ID when that column is null.
                    Dim nodeId As Integer = Convert.ToInt32(SQLDataReader(0))
                    Dim deviceid As Int64 = 0
                    If SQLDataReader(11) Is DBNull.Value Then
                        deviceid = nodeId
                    Else
                        deviceid = Convert.ToInt64(SQLDataReader(11))
                    End If

                    ' Counts one per row read, so three rows with device 7 leave ChannelList(7) at
                    ' 3. A node that appears in two differing result rows is counted twice, and
                    ' its later row overwrites the earlier one in NodeList.
                    If ChannelList.Count > 0 AndAlso ChannelList.ContainsKey(deviceid) Then
                        ChannelList(deviceid) = ChannelList(deviceid) + 1
                    Else
                        ChannelList.Add(deviceid, 1)
                    End If

                    If SQLDataReader(15) Is DBNull.Value Then
                        ns.DeviceDetail = ""
                    Else
                        ns.DeviceDetail = SQLDataReader(15)
                    End If

                    If NodeList.ContainsKey(SQLDataReader(0)) Then
                        NodeList(SQLDataReader(0)) = ns
                    Else
                        NodeList.Add(SQLDataReader(0), ns)
                    End If

                End While
                ' Set inside the Using block, after the loop has finished.
                ReadDB = True
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit LoadNodeSettings()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Writes one trip flag for a node to NodeSettings as 1 or 0. Type must be LCL, UCL or BATT;
    ''' any other value leaves the command text empty, so execution fails and is only logged.
    ''' </summary>
    Private Sub UpdateNodeSetting_Tripped(ByVal NodeID As Integer, ByVal Type As String, ByVal TripData As Boolean)
        _logData.Log("enter UpdateNodeSetting_Tripped()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        ' ReadDB is cleared before the write, even if the write then fails, so the next
        ' LoadNodeSettings reloads in both cases.
        ReadDB = False
        Dim cmdText As String = ""
        Dim iTrip As Integer = IIf(TripData, 1, 0)
        Try
            If Type = "LCL" Then
                cmdText = "Update [NodeSettings] set [LCL_Tripped]=" & iTrip & " where [NodeID]=" & CType(NodeID, String)
            ElseIf Type = "UCL" Then
                cmdText = "Update [NodeSettings] set [UCL_Tripped]=" & iTrip & " where [NodeID]=" & CType(NodeID, String)
            ElseIf Type = "BATT" Then
                cmdText = "Update [NodeSettings] set [BATT_Tripped]=" & iTrip & " where [NodeID]=" & CType(NodeID, String)
            End If
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdText, SQLConnection)
                SQLCommand.ExecuteScalar()
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit UpdateNodeSetting_Tripped()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Writes the SMSAlarm column as 1 or 0 and clears ReadDB before the write, as
    ''' UpdateNodeSetting_Tripped does.
    ''' </summary>
    Private Sub UpdateNodeSetting_SMS(ByVal NodeID As Integer, ByVal Value As Boolean)
        _logData.Log("enter UpdateNodeSetting_Tripped()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        ReadDB = False
        Dim cmdText As String = ""
        Dim iTrip As Integer = IIf(Value, 1, 0)
        Try
            cmdText = "Update [NodeSettings] set [SMSAlarm]=" & iTrip & " where [NodeID]=" & CType(NodeID, String)

            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdText, SQLConnection)
                SQLCommand.ExecuteScalar()
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit UpdateNodeSetting_SMS()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Reads the limit columns for one node from LastReadings and reports each as True when its
    ''' text is non-empty. With no row, UCLStatus and LCLStatus keep whatever the caller passed in,
    ''' and a failure is only logged.
    ''' </summary>
    Public Sub GetNodeStatus(ByVal NodeID As Integer, ByRef UCLStatus As Boolean, ByRef LCLStatus As Boolean)
        _logData.Log("enter GetNodeStatus()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim Status As Boolean = False
        Try
            Dim cmdText As String = "SELECT [NodeID],[Above UCL] AS Above_UCL, [Below LCL] AS Below_LCL " & _
                                    "FROM [LastReadings] " & _
                                    "where [NodeID]=" & NodeID & _
                                    " ORDER BY [NodeID]"
            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdText, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then
                    ' Column 2 is Below LCL and column 1 is Above UCL, as in the SELECT list.
                    LCLStatus = IIf(SQLDataReader(2) = "", False, True)
                    UCLStatus = IIf(SQLDataReader(1) = "", False, True)
                End If
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetNodeStatus(), Return " & Status, MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Applies the same rule to WTRLastReadings for channels 4 and 5. Each numbered parameter pairs
    ''' with the column of the same number, and the outputs stay unchanged when no row exists.
    ''' </summary>
    Public Sub GetWTRNodeStatus(ByVal NodeID As Integer, ByRef UCLStatus4 As Boolean, ByRef LCLStatus4 As Boolean, ByRef UCLStatus5 As Boolean, ByRef LCLStatus5 As Boolean)
        _logData.Log("enter GetWTRNodeStatus()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim Status = False
        Try
            Dim cmdText As String = "SELECT [NodeID],Above_UCL4, Below_LCL4,Above_UCL5, Below_LCL5 " & _
                                    "FROM [WTRLastReadings] " & _
                                    "where [NodeID]=" & NodeID

            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdText, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then
                    LCLStatus4 = IIf(SQLDataReader(2) = "", False, True)
                    UCLStatus4 = IIf(SQLDataReader(1) = "", False, True)
                    LCLStatus5 = IIf(SQLDataReader(4) = "", False, True)
                    UCLStatus5 = IIf(SQLDataReader(3) = "", False, True)
                End If
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetWTRNodeStatus(), Return " & Status, MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Applies the same rule to WTR2LastReadings for channels 3 to 5, with each parameter pairing
    ''' with the column of the same number.
    ''' </summary>
    Public Sub GetWTR2NodeStatus(ByVal NodeID As Integer, ByRef UCLStatus3 As Boolean, ByRef LCLStatus3 As Boolean, ByRef UCLStatus4 As Boolean, ByRef LCLStatus4 As Boolean, ByRef UCLStatus5 As Boolean, ByRef LCLStatus5 As Boolean)
        _logData.Log("enter GetWTR2NodeStatus()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim Status = False
        Try
            Dim cmdText As String = "SELECT [NodeID],Above_UCL3, Below_LCL3, Above_UCL4, Below_LCL4,Above_UCL5, Below_LCL5 " & _
                                    "FROM [WTR2LastReadings] " & _
                                    "where [NodeID]=" & NodeID

            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdText, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then
                    UCLStatus3 = IIf(SQLDataReader(1) = "", False, True)
                    LCLStatus3 = IIf(SQLDataReader(2) = "", False, True)
                    UCLStatus4 = IIf(SQLDataReader(3) = "", False, True)
                    LCLStatus4 = IIf(SQLDataReader(4) = "", False, True)
                    UCLStatus5 = IIf(SQLDataReader(5) = "", False, True)
                    LCLStatus5 = IIf(SQLDataReader(6) = "", False, True)
                End If
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetWTR2NodeStatus(), Return " & Status, MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Applies the same rule to WTRUPSLastReadings for channels 1 to 3, with each parameter pairing
    ''' with the column of the same number.
    ''' </summary>
    Public Sub GetWTRUPS_NodeStatus(ByVal NodeID As Integer, ByRef UCLStatus1 As Boolean, ByRef LCLStatus1 As Boolean, ByRef UCLStatus2 As Boolean, ByRef LCLStatus2 As Boolean, ByRef UCLStatus3 As Boolean, ByRef LCLStatus3 As Boolean)
        _logData.Log("enter GetWTRUPS_NodeStatus()", MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
        Dim Status = False
        Try
            Dim cmdText As String = "SELECT [NodeID],Above_UCL1, Below_LCL1, Above_UCL2, Below_LCL2,Above_UCL3, Below_LCL3 " & _
                                    "FROM [WTRUPSLastReadings] " & _
                                    "where [NodeID]=" & NodeID

            Using SQLConnection = New SqlConnection(ConnectionString)
                SQLConnection.Open()
                Dim SQLCommand As New SqlCommand(cmdText, SQLConnection)
                Dim SQLDataReader As SqlDataReader = SQLCommand.ExecuteReader
                If SQLDataReader.Read Then
                    UCLStatus1 = IIf(SQLDataReader(1) = "", False, True)
                    LCLStatus1 = IIf(SQLDataReader(2) = "", False, True)
                    UCLStatus2 = IIf(SQLDataReader(3) = "", False, True)
                    LCLStatus2 = IIf(SQLDataReader(4) = "", False, True)
                    UCLStatus3 = IIf(SQLDataReader(5) = "", False, True)
                    LCLStatus3 = IIf(SQLDataReader(6) = "", False, True)
                End If
                SQLConnection.Close()
            End Using
        Catch SQLExcp As SqlException
            _logData.Log(SQLExcp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        Catch Excp As Exception
            _logData.Log(Excp.Message, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
        End Try
        _logData.Log("exit GetWTRUPS_NodeStatus(), Return " & Status, MODULE_NAME, clsLog._logLevelType.LOG_DEBUG)
    End Sub

    ''' <summary>
    ''' Returns how many loaded rows share the given value as their device key, or 0 before any load
    ''' or for an unknown key. The argument is looked up as a device key. That key equals a node ID
    ''' only where the node's device column was null or holds that same number.
    ''' </summary>
    Public Function GetChannelCountForNode(ByVal NodeID As Integer) As Integer
        If ChannelList.Count = 0 Then
            Return 0
        End If
        If (ChannelList.ContainsKey(NodeID)) Then
            Return ChannelList(NodeID)
        End If
        Return 0
    End Function

End Class
