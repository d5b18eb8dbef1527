' Shared helper class for a monitoring web application. It reads node, device and site settings
' from SQL Server through SqlClient and Enterprise Library, and runs time-range queries that feed
' graphs. It also thins long time series for plotting, converts LoRa node IDs between packed
' integers and slash-separated text, and decodes packed humidity and temperature readings. Most
' methods catch their own exceptions, log them through Log and return a default such as Nothing,
' 0, an empty string or a partly filled result. Log and WriteToEventLog call each other, and the
' thread-static InEventLogWrite flag bounds that recursion.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Data.Common
Imports System.Management
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Class CGlobal
    Public Error_Message As String = "Please verify the input and try again."

    Public DataCountLimitForCompression As Integer = 2000
    ''' <summary>
    ''' Passed as the module column to Log by the methods that do not name a module literally.
    ''' </summary>
    Private ModuleName As String = "CGlobal.vb"
    ''' <summary>
    ''' Set only while WriteToEventLog is inside its own call to Log. If that Log call fails and
    ''' reports back through WriteToEventLog, the nested call sees True, writes to the event log and
    ''' skips Log, so the chain stops after one round. ThreadStatic gives each thread its own flag,
    ''' starting False, so concurrent requests do not suppress each other's text logging.
    ''' </summary>
    <ThreadStatic()> Private Shared InEventLogWrite As Boolean

    ''' <summary>
    ''' A wider node record that also carries device, gateway and DEV_EUI fields. Note that
    ''' SampleRateSec is a String here, while NodeInfo holds it as an Integer.
    ''' </summary>
    Structure NodeInfoAll
        Public NodeID As Integer
        Public Description As String
        Public SampleRateSec As String
        Public Units As String
        Public MinValue As Decimal
        Public MaxValue As Decimal
        Public LCL As Decimal
        Public UCL As Decimal
        Public SMSAlarm As Byte
        Public ExcursionLimit As Integer
        Public Precision As Integer
        Public NodeDetail As String
        Public NodeConfigDetail As String
        Public NodeConfigDetail1 As String
        Public DeviceID As Long
        Public DeviceType As String
        Public DeviceDetail As String
        Public GW_IPAdress As String
        Public DEV_EUI As String
    End Structure
    ''' <summary>
    ''' Descriptive fields of a WSTM device, with Pressure paired with its own unit string.
    ''' </summary>
    Structure WSTMDeviceInfo
        Public DeviceID As Integer
        Public Name As String
        Public Location As String
        Public ModelNumber As String
        Public Application As String
        Public [Type] As String
        Public Mfr As String
        Public Size As String
        Public Pressure As Decimal
        Public PressureUnit As String
    End Structure
    ''' <summary>
    ''' Alarm limits of one WSTM alarm profile: one inlet pair, three outlet limits and an excursion
    ''' count.
    ''' </summary>
    Structure WSTMDeviceAlarmProfileInfo
        Public AlarmProfileID As Integer
        Public Name As String
        Public AlarmEnabled As Boolean
        Public ExcursionLimit As Integer
        Public InletMinGoodTemp As Decimal
        Public InletMaxOSTemp As Decimal
        Public OutletMaxLeakingTemp As Decimal
        Public OutletMaxGoodTemp As Decimal
        Public OutletMaxOSTemp As Decimal

    End Structure
    ''' <summary>
    ''' Category codes are numbered explicitly from 1 to 6, so reordering the members does not
    ''' change the stored numbers.
    ''' </summary>
    Enum WSTMCategoryType As Integer
        Application = 1
        [Type] = 2
        Manufacturer = 3
        Size = 4
        PressureUnit = 5
        SizeUnit = 6
    End Enum
    ''' <summary>
    ''' Filled by both GetNodeInfoListFromDB overloads, but not identically. The parameterless one
    ''' sets DeviceID and leaves Description empty, and the filtered one sets Description and leaves
    ''' DeviceID at 0. A NULL Precision becomes -1, and a NULL NodeDetail or NodeConfigDetail
    ''' becomes a single space.
    ''' </summary>
    Structure NodeInfo
        Public NodeID As Integer
        Public MinValue As Decimal
        Public MaxValue As Decimal
        Public Precision As Integer
        Public NodeDetail As String
        Public NodeConfigDetail As String
        Public Units As String
        Public LCL As Decimal
        Public UCL As Decimal
        Public SampleRateSec As Integer
        Public Description As String
        Public DeviceID As Long
    End Structure
    ''' <summary>
    ''' Finds the first Plug and Play device whose name contains "AT Command Port", takes the COM
    ''' port name out of the parenthesised part of that name, and writes it to SiteSettings.COMPort.
    ''' Nothing is written when no such device exists.
    ''' </summary>
    Public Sub SetCOMPort()
        Dim objWMIService As ManagementObjectSearcher
        Dim objItems As ManagementObjectCollection
        Dim obj As ManagementObject
        Dim InStrValue As Integer
        Dim ConnectionString As String
        Dim StrSQL, MidText As String
        Dim Answer As Object
        Dim stringArray As String()
        Try

            ' WMI query over all Plug and Play devices; the order in which they are enumerated is
            ' not specified, so with several matching devices the first one returned wins.
            objWMIService = New ManagementObjectSearcher("Select * from Win32_PnPEntity")
            If objWMIService Is Nothing Then
                Log("Failed to create ManagementObjectSearcher object. Can't set the COM Port", "TALVITRAWebApp", "CGlobal.aspx")
                Exit Sub
            Else
                objItems = objWMIService.Get()
            End If
            For Each obj In objItems
                If obj("Name") IsNot Nothing Then
                    If CStr(obj("Name")).Contains("AT Command Port") Then
                        ' InStr is 1-based and returns 0 when "(COM" is absent; in that case Right
                        ' below keeps the whole name.
                        InStrValue = InStr(CStr(obj("Name")), "(COM")
                        ' Keeps everything after the opening parenthesis. For a name "X (COM5)" of
                        ' length 8, InStr gives 3, Right takes 5 characters, "COM5)", and the
                        ' split on ")" below leaves "COM5" in the first element.
                        MidText = Right(CStr(obj("Name")), CStr(obj("Name")).Length - InStrValue)
                        Dim stringSeparators() As String = {")"}
                        stringArray = MidText.Split(stringSeparators, StringSplitOptions.None)
                        ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

                        ' An empty first piece, for example a name that starts with ")", leaves
                        ' the table untouched.
                        If stringArray(0) = "" Then
                            Exit Sub
                        End If
                        StrSQL = ""
                        ' The statement has no WHERE clause, so it sets COMPort on every row of
                        ' SiteSettings.
                        StrSQL = "UPDATE [dbo].[SiteSettings] SET [COMPort] = @COMPort"
                        Using SQLConn = New SqlConnection(ConnectionString)
                            SQLConn.Open()
                            Dim SQLCmd = New SqlCommand(StrSQL, SQLConn)
                            SQLCmd.Parameters.AddWithValue("@COMPort", stringArray(0))
                            ' ExecuteScalar still runs the UPDATE. An UPDATE returns no result
                            ' set, so Answer receives Nothing.
                            Answer = SQLCmd.ExecuteScalar()
                            SQLConn.Close()
                        End Using
                        ' Stops after the first matching device, so at most one UPDATE is issued.
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            ' WMI errors and database errors both end up here, so the method logs the failure and
            ' does not throw to the caller.
            Log("SetCOMPort Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub


    ''' <summary>
    ''' Writes to the Windows Application log under the source "TALVITRAWebApp", and also to the text log
    ''' through Log. Any exception makes it return False.
    ''' </summary>
    Public Function WriteToEventLog(ByVal Entry As String, Optional ByVal EventType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information) As Boolean
        Dim applicationName As String = "TALVITRAWebApp"
        Dim appEventLog As New System.Diagnostics.EventLog
        Try
            ' Create an event source named "TALVITRAWebApp".
            If Not EventLog.SourceExists(applicationName) Then
                EventLog.CreateEventSource(applicationName, "Application")
            End If
            appEventLog.Source = applicationName
            appEventLog.WriteEntry(Entry, EventType)
            ' Log reports its own IO failures through WriteToEventLog, so the flag lets this entry
            ' reach the text log once and keeps a failing Log from looping back here. The inner
            ' Finally clears the flag even when Log throws.
            If Not InEventLogWrite Then
                InEventLogWrite = True
                Try
                    Log(Entry, "TALVITRAWebApp", "CGlobal")
                Finally
                    InEventLogWrite = False
                End Try
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one timestamped line to c:/WGRlog/&lt;LogFileName&gt;.txt and creates the folder and
    ''' file on first use. When the file passes 4,000,000 bytes it is renamed with a timestamp
    ''' suffix and a fresh file is started. Opening the file and writing the line sit in separate
    ''' Try blocks, so a failure in either one is reported to the event log and is not thrown.
    ''' </summary>
    Public Sub Log(ByVal TextValue As String, Optional ByVal LogFileName As String = "TALVITRAWebApp", Optional ByVal ModuleName As String = "")
        Dim PathName As String = "c:/WGRlog/" & LogFileName & ".txt"
        Dim PathName_old As String = "c:/WGRlog/" & LogFileName & "_old.txt"
        Dim S As StreamWriter = Nothing
        Try
            If Not (File.Exists(PathName)) Then

                ' CreateDirectory does nothing if the folder already exists, so it is safe to call
                ' before each new file.
                My.Computer.FileSystem.CreateDirectory("c:\WGRlog")
                S = File.CreateText(PathName)
                ' The header line is written only when the file is new. The normal entry is still
                ' added by the second Try below.
                S.WriteLine(LogFileName + " Info-")
            Else
                Dim info As New FileInfo(PathName)
                ' The size limit is in bytes. For example, a 4,000,001-byte file is rotated before
                ' this entry is written, so the entry lands at the top of a new file.
                If info.Length > 4000000 Then
                    ' Now is turned into text with the current thread culture (see SetCulture), so
                    ' the suffix format depends on that culture. Only "/" and ":" are replaced
                    ' below; spaces and any other separators stay in the file name.
                    Dim CurrntDate As String = Now()
                    Dim strCurrntDate As String = CurrntDate.Replace("/", "_")
                    strCurrntDate = strCurrntDate.Replace(":", "_")
                    PathName_old = "c:/WGRlog/" & LogFileName & "_" & strCurrntDate & ".txt"
                    ' If two rotations happen within the same second, the target name already
                    ' exists and File.Move throws an IOException. S then stays Nothing, and this
                    ' entry is reported to the event log but not written to the file.
                    File.Move(PathName, PathName_old)
                    S = File.CreateText(PathName)
                    S.WriteLine(LogFileName + " TALVITRAWebApp Info-")
                Else
                    ' AppendText opens an existing file for appending; it is closed again after
                    ' the single line, so the file is not held open between calls.
                    S = File.AppendText(PathName)
                End If

            End If

        Catch ex As IOException
            ' These event-log calls can re-enter Log through WriteToEventLog; the InEventLogWrite
            ' flag limits that to one extra round.
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
            If ex.InnerException IsNot Nothing Then
                WriteToEventLog(ex.InnerException.Message, EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        Try
            If S IsNot Nothing Then
                ' Entry layout is "time;module;text", with the time formatted by the current
                ' culture.
                S.WriteLine(Now & ";" & ModuleName & ";" & TextValue)
                S.Close()
            End If
        Catch ex As Exception
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Parses a node specification into distinct integer IDs, keeping the order in which they first
    ''' appear. Tokens are split on commas; a token can be an inclusive range "a-b", a LoRa slash
    ''' form, or a plain integer, and empty tokens are ignored. Example: "5,7-9,7" gives [5,7,8,9].
    ''' Any conversion error logs the failure and returns Nothing rather than an empty list, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function GetNodeList(ByVal NodeString As String) As List(Of Integer)
        Dim ListNodeID As List(Of Integer) = New List(Of Integer)
        Try
            ' Without a comma the input is one token, handled by the branches further down; with a
            ' comma each token goes through the same tests in turn.
            If NodeString.Contains(",") Then
                Dim splitedValue As String() = NodeString.Split(",")
                Dim NodeID As Integer = 0
                Dim LoRaNodeID As Integer = 0
                For i = 0 To splitedValue.Length - 1
                    ' Only the first two pieces of a range are used, so "3-5-9" covers 3 to 5. A
                    ' start above the end adds nothing. A leading minus sign, as in "-4", leaves
                    ' an empty first piece, which makes CInt throw.
                    If splitedValue(i).Contains("-") Then
                        Dim DeviceList As String() = splitedValue(i).Split("-")
                        Dim j As Integer = 0
                        For j = CInt(DeviceList(0)) To CInt(DeviceList(1))
                            If Not ListNodeID.Contains(j) Then
                                ListNodeID.Add(j)
                            End If
                        Next
                    ElseIf splitedValue(i) = "" Then
                    ElseIf splitedValue(i).Contains("/") Then
                        ' Four slash-separated parts select the packed layout of GetLoRaDBNodeID,
                        ' and any other count selects GetLoRaDBNodeID_NewScheme. Both helpers
                        ' catch their own errors and give back 0, which is then added like a
                        ' normal ID.
                        Dim partCount As Integer = splitedValue(i).Split("/").Length
                        If partCount = 4 Then
                            LoRaNodeID = GetLoRaDBNodeID(splitedValue(i))
                        Else
                            LoRaNodeID = GetLoRaDBNodeID_NewScheme(splitedValue(i))
                        End If
                        If Not ListNodeID.Contains(LoRaNodeID) Then
                            ListNodeID.Add(LoRaNodeID)
                        End If
                    Else
                        NodeID = CInt(splitedValue(i))
                        If Not ListNodeID.Contains(NodeID) Then
                            ListNodeID.Add(NodeID)
                        End If
                    End If
                Next
            ElseIf NodeString.Contains("-") Then
                ' The range test comes before the slash test, so a lone token containing both "-"
                ' and "/" is treated as a range and fails in CInt.
                Dim DeviceList As String() = NodeString.Split("-")
                Dim j As Integer = 0
                For j = CInt(DeviceList(0)) To CInt(DeviceList(1))
                    If Not ListNodeID.Contains(j) Then
                        ListNodeID.Add(j)
                    End If
                Next
            ElseIf NodeString = "" Then
            Else
                If NodeString.Contains("/") Then
                    Dim partCount As Integer = NodeString.Split("/").Length
                    If partCount = 4 Then
                        ListNodeID.Add(GetLoRaDBNodeID(NodeString))
                    Else
                        ListNodeID.Add(GetLoRaDBNodeID_NewScheme(NodeString))
                    End If
                Else
                    ListNodeID.Add(CInt(NodeString))
                End If
            End If
        Catch ex As Exception
            Log("GetNodeList() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            Return Nothing
        End Try
        Return ListNodeID
    End Function

    ''' <summary>
    ''' Returns every NodeID in NodeSettings, in whatever order the server sends them, since the
    ''' query has no ORDER BY. After an error the list holds the rows read before the failure, not
    ''' Nothing.
    ''' </summary>
    Public Function GetNodeIDListFromDB() As List(Of Integer)
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "SELECT [NodeID] FROM [dbo].[NodeSettings]"
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeID As List(Of Integer) = New List(Of Integer)
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            While myReader.Read()
                ' The reader value is an Object and is converted to Integer implicitly; a NULL
                ' NodeID throws and ends the read through the catch.
                ListNodeID.Add(myReader(0))
            End While
            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetNodeIDListFromDB() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        Return ListNodeID
    End Function

    ''' <summary>
    ''' Maps NodeID to DeviceID for all nodes, and the SortedDictionary keeps the keys in ascending
    ''' NodeID order. A NodeID that appears twice makes Add throw, and the method then returns the
    ''' pairs read so far. Its errors are logged under the GetNodeIDListFromDB label.
    ''' </summary>
    Public Function GetNodeAndDeviceIDListFromDB() As SortedDictionary(Of Integer, Long)
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "SELECT DeviceID,NodeID FROM [dbo].[NodeSettings]"
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeID As SortedDictionary(Of Integer, Long) = New SortedDictionary(Of Integer, Long)
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            While myReader.Read()
                ' The column order in the query is DeviceID then NodeID, so index 1 is the key and
                ' index 0 is the value.
                ListNodeID.Add(myReader(1), myReader(0))
            End While
            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetNodeIDListFromDB() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        Return ListNodeID
    End Function

    ''' <summary>
    ''' A null or empty DeviceDetail drops the WHERE clause and returns all NodeIDs, just like the
    ''' parameterless overload. Otherwise the value is passed as a parameter, not spliced into the
    ''' SQL.
    ''' </summary>
    Public Function GetNodeIDListFromDB(ByVal DeviceDetail As String) As List(Of Integer)
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "SELECT [NodeID] FROM [dbo].[NodeSettings]"
        If Not String.IsNullOrEmpty(DeviceDetail) Then
            strselectqueery = strselectqueery & " where DeviceDetail = @DeviceDetail"
        End If
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeID As List(Of Integer) = New List(Of Integer)
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            If Not String.IsNullOrEmpty(DeviceDetail) Then
                cmd.Parameters.AddWithValue("@DeviceDetail", DeviceDetail)
            End If
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            While myReader.Read()
                ListNodeID.Add(myReader(0))
            End While
            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetNodeIDListFromDB() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        Return ListNodeID
    End Function

    ''' <summary>
    ''' Returns the IDs of nodes measured in mV as a comma-led string: rows 12 and 15 give ",12,15",
    ''' and no match gives "". NodeDescription is either "ALL" or a ready-made SQL list of quoted
    ''' literals such as "'Tank 1', N'O''Brien'". When the caller passes a dictionary, each NodeID
    ''' is added with its Description.
    ''' </summary>
    Public Function GetNodeIDListFromDescription(ByVal NodeDescription As String, Optional ByRef DeviceDesc As Dictionary(Of Integer, String) = Nothing, Optional ByVal DataType As String = "") As String
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = ""
        If NodeDescription = "ALL" Then
            strselectqueery = "SELECT [NodeID],Description FROM [dbo].[NodeSettings] where Units='mV'"
        Else
            ' The pattern accepts one or more single-quoted literals, each with an optional N
            ' prefix and with embedded quotes doubled, separated by commas and optional
            ' whitespace. Anything else, such as "1,2" or an unclosed quote, is rejected before
            ' any SQL is built, and the method returns "".
            If NodeDescription Is Nothing OrElse Not Regex.IsMatch(NodeDescription, "^\s*N?'(?:[^']|'')*'(?:\s*,\s*N?'(?:[^']|'')*')*\s*$") Then
                Log("GetNodeIDListFromDescription() Error;invalid description list", "TALVITRAWebApp", "CGlobal.vb")
                Return ""
            End If
            strselectqueery = "SELECT [NodeID],Description FROM [dbo].[NodeSettings] where Units='mV' and Description in (" & NodeDescription & ")"
        End If

        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeID As String = ""
        Try
            ' DataType reaches GetDBSelectResult, where only the exact-case text
            ' "TALVITRAData_Arch" selects the archive database. GetDBSelectResult returns Nothing
            ' on failure, and reading Rows from Nothing throws into the catch here, so the method
            ' returns "".
            Dim results As DataTable = GetDBSelectResult(strselectqueery, DataType)

            For i = 0 To results.Rows.Count - 1
                ' The comma goes before each ID, which is why a non-empty result starts with a
                ' comma.
                ListNodeID = ListNodeID & "," & results.Rows(i)(0)
                If DeviceDesc IsNot Nothing Then
                    ' Dictionary.Add throws on a NodeID already present. That ends the loop
                    ' through the catch and returns the IDs collected so far; a dictionary the
                    ' caller filled beforehand can trigger this too.
                    DeviceDesc.Add(results.Rows(i)(0), results.Rows(i)(1))
                End If
            Next

            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetNodeIDListFromDescription() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        Return ListNodeID
    End Function
    ''' <summary>
    ''' Descriptions of the mV nodes whose DeviceDetail is 'UPS', in server order. After an error,
    ''' the descriptions read so far are returned.
    ''' </summary>
    Public Function GetWTRUPSNodeDescriptionListFromDB() As List(Of String)
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "SELECT [Description] FROM [dbo].[NodeSettings] where Units='mV' and DeviceDetail='UPS'"
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeID As List(Of String) = New List(Of String)
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            While myReader.Read()
                ListNodeID.Add(myReader(0))
            End While
            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetWTRUPSNodeIDListFromDB() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        Return ListNodeID
    End Function


    ''' <summary>
    ''' Loads the settings of all nodes into a fixed array of 1101 NodeInfo slots, indexes 0 to
    ''' 1100. Rows fill the slots from index 0, and any slot not filled keeps default values: NodeID
    ''' 0, zero limits and Nothing strings. Callers scan the whole array, so they also meet those
    ''' empty slots. A NULL in MinValue, MaxValue, Units, LCL, UCL, SampleRateSec or DeviceID throws
    ''' during conversion and ends the read, leaving the later slots empty.
    ''' </summary>
    Public Function GetNodeInfoListFromDB() As NodeInfo()
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        ' For LoRa humidity nodes of type TALVITRA, LCL and UCL are cast to DECIMAL, which in SQL
        ' Server defaults to scale 0, so those values arrive as whole numbers. Other nodes keep
        ' their stored limits.
        Dim strselectqueery As String = "SELECT [NodeID], [MinValue], [MaxValue],[Precision],[NodeDetail],[NodeConfigDetail],[Units],case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(LCL as Decimal) else LCL end AS 'LCL', case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(UCL as Decimal) else UCL end as 'UCL',SampleRateSec,DeviceID FROM [dbo].[NodeSettings]"
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        ' VB array bounds are inclusive, so (1100) gives 1101 elements. A 1102nd row throws
        ' IndexOutOfRangeException, the catch logs it, and the first 1101 rows are returned.
        Dim ListNodeInfo(1100) As NodeInfo
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            Dim i As Integer = 0
            ' i counts the rows read and is also the next free slot.
            While myReader.Read()

                ListNodeInfo(i).NodeID = myReader(0)
                ListNodeInfo(i).MinValue = myReader(1)
                ListNodeInfo(i).MaxValue = myReader(2)
                If myReader(3) Is DBNull.Value Then
                    ListNodeInfo(i).Precision = -1
                Else
                    ListNodeInfo(i).Precision = myReader(3)
                End If

                If myReader(4) Is DBNull.Value Then
                    ListNodeInfo(i).NodeDetail = " "
                Else
                    ListNodeInfo(i).NodeDetail = myReader(4)
                End If

                If myReader(5) Is DBNull.Value Then
                    ListNodeInfo(i).NodeConfigDetail = " "
                Else
                    ListNodeInfo(i).NodeConfigDetail = myReader(5)
                End If
                ListNodeInfo(i).Units = myReader(6)
                ListNodeInfo(i).LCL = myReader(7)
                ListNodeInfo(i).UCL = myReader(8)
                ListNodeInfo(i).SampleRateSec = myReader(9)
                ListNodeInfo(i).DeviceID = myReader(10)

                i = i + 1
            End While
            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetNodeInfoListFromDB() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        Return ListNodeInfo
    End Function
    ''' <summary>
    ''' Same array shape as the parameterless overload, but limited to nodes whose DeviceDetail or
    ''' DeviceType equals the argument, and it fills Description instead of DeviceID. An empty
    ''' argument selects every node. Errors are written to the text log only, not to the event log.
    ''' </summary>
    Public Function GetNodeInfoListFromDB(ByVal DeviceDetail As String, Optional ByVal DataType As String = "") As NodeInfo()
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "SELECT [NodeID], [MinValue], [MaxValue],[Precision],[NodeDetail],[NodeConfigDetail],[Units],case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(LCL as Decimal) else LCL end AS 'LCL', case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(UCL as Decimal) else UCL end as 'UCL',SampleRateSec,Description FROM [dbo].[NodeSettings]"
        If Not String.IsNullOrEmpty(DeviceDetail) Then
            ' Doubling single quotes keeps the value inside its SQL literal, so "O'Neil" becomes
            ' 'O''Neil'.
            Dim SafeDeviceDetail As String = DeviceDetail.Replace("'", "''")
            strselectqueery = strselectqueery & " where DeviceDetail = '" & SafeDeviceDetail & "' or DeviceType='" & SafeDeviceDetail & "'"
        End If
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
        If (UCase(DataType) = UCase("TALVITRAData_Arch")) Then
            Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
        Else
            Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
        End If

        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeInfo(1100) As NodeInfo
        Try

            ' The rows come from GetDBSelectResult, whose archive choice is case-sensitive, unlike
            ' the UCase test just above. When it returns Nothing, reading Rows throws into the
            ' catch and the array comes back with every slot empty.
            Dim ReaderData As DataTable = GetDBSelectResult(strselectqueery, DataType)
            Dim i As Integer = 0
            Dim j As Integer = 0
            For i = 0 To ReaderData.Rows.Count - 1

                ListNodeInfo(j).NodeID = ReaderData.Rows(i)(0)
                ListNodeInfo(j).MinValue = ReaderData.Rows(i)(1)
                ListNodeInfo(j).MaxValue = ReaderData.Rows(i)(2)
                If ReaderData.Rows(i)(3) Is DBNull.Value Then
                    ListNodeInfo(j).Precision = -1
                Else
                    ListNodeInfo(j).Precision = ReaderData.Rows(i)(3)
                End If

                If ReaderData.Rows(i)(4) Is DBNull.Value Then
                    ListNodeInfo(j).NodeDetail = " "
                Else
                    ListNodeInfo(j).NodeDetail = ReaderData.Rows(i)(4)
                End If

                If ReaderData.Rows(i)(5) Is DBNull.Value Then
                    ListNodeInfo(j).NodeConfigDetail = " "
                Else
                    ListNodeInfo(j).NodeConfigDetail = ReaderData.Rows(i)(5)
                End If

                ListNodeInfo(j).Units = ReaderData.Rows(i)(6)
                ListNodeInfo(j).LCL = ReaderData.Rows(i)(7)
                ListNodeInfo(j).UCL = ReaderData.Rows(i)(8)
                ListNodeInfo(j).SampleRateSec = ReaderData.Rows(i)(9)
                If ReaderData.Rows(i)(10) Is DBNull.Value Then
                    ListNodeInfo(j).Description = " "
                Else
                    ListNodeInfo(j).Description = ReaderData.Rows(i)(10)
                End If

                j = j + 1
            Next

            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetNodeInfoListFromDB() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try

        Return ListNodeInfo
    End Function


    ''' <summary>
    ''' Thins a time series for plotting. A point is kept when its value has not been kept before. A
    ''' point that repeats an earlier kept value is dropped while the recent changes stay small,
    ''' with tolerance and run length set by the total point count. Each step is measured against
    ''' the last kept value, scaled by a precision derived from YScale. The last two points are
    ''' kept, and the kept points are returned as a new dictionary in the order they were seen.
    ''' </summary>
    Public Function GetCompressedData(ByVal NodeData As Dictionary(Of DateTime, Double), ByVal YScale As Integer) As Dictionary(Of DateTime, Double)
        Dim CompressedData As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)

        Dim listofdateTime As List(Of DateTime) = New List(Of DateTime)
        Dim listofValue As List(Of Double) = New List(Of Double)
        Dim i As Integer = 0
        Dim SBTempAppendedValue As StringBuilder = New StringBuilder()
        Dim totalcount As Integer = 0
        Dim precisionValue As Decimal = 1
        Try


            ' YScale sets the step unit p: 9 or less gives 0.25, 10 to 50 gives 0.5, 51 to 99
            ' gives 1, 100 to 999 gives 3, and anything larger gives 4.
            Select Case YScale
                Case Is <= 9
                    precisionValue = 0.25
                Case 10 To 50
                    precisionValue = 0.5
                Case 51 To 99
                    precisionValue = 1
                Case 100 To 999
                    precisionValue = 3
                Case Else
                    precisionValue = 4
            End Select

            For Each kvp As KeyValuePair(Of DateTime, Double) In NodeData
                Dim dt As DateTime = kvp.Key
                Dim value As Double = kvp.Value
                ' i equals listofValue.Count, because it grows only on iterations that keep a
                ' point, so listofValue(i - 1) is the last kept value. The change from it is
                ' graded A (<p), B (<2p), C (<3p) or D (<4p). With p = 0.5, a change of 0.3 gives
                ' A and 1.7 gives D. A change of exactly 2.0 adds no letter, and 2.5 clears the
                ' run.
                If i > 0 Then
                    If Math.Abs(value - listofValue(i - 1)) < 1 * precisionValue Then
                        SBTempAppendedValue.Append("A")
                    ElseIf Math.Abs(value - listofValue(i - 1)) < 2 * precisionValue Then
                        SBTempAppendedValue.Append("B")
                    ElseIf Math.Abs(value - listofValue(i - 1)) < 3 * precisionValue Then
                        SBTempAppendedValue.Append("C")
                    ElseIf Math.Abs(value - listofValue(i - 1)) < 4 * precisionValue Then
                        SBTempAppendedValue.Append("D")
                    End If
                    If Math.Abs(value - listofValue(i - 1)) > 4 * precisionValue Then
                        SBTempAppendedValue.Length = 0
                    End If
                End If

                ' Contains looks at every kept value, not just the last one. A value seen anywhere
                ' earlier counts as a repeat and goes to the size rules below.
                If Not listofValue.Contains(value) Then
                    listofdateTime.Add(dt)
                    listofValue.Add(value)
                    SBTempAppendedValue.Length = 0
                Else
                    ' totalcount equals the index of the current point, so this is true for the
                    ' last two points. Clearing the run there makes every tier's test fail, which
                    ' keeps those repeats.
                    If Math.Abs(NodeData.Count - totalcount) < 3 Then
                        SBTempAppendedValue.Length = 0
                    End If


                    ' Tiers by total count: 120000 or more drops a repeat while the run is under
                    ' 120 letters and holds any of A to D; 60000 or more uses 90. From 30000 the
                    ' limit is 60 and D is not allowed. From 15000, 7000 and 3000 the limits are
                    ' 30, 20 and 8, and only A or B may appear. Below 3000 the limit is 4 and the
                    ' run must contain A or B.
                    If (NodeData.Count >= 120000) Then


                        If ((SBTempAppendedValue.Length < 120) And (SBTempAppendedValue.ToString().Contains("A") Or SBTempAppendedValue.ToString().Contains("B") Or SBTempAppendedValue.ToString().Contains("C") Or SBTempAppendedValue.ToString().Contains("D"))) Then
                            totalcount = totalcount + 1
                            ' A dropped point still counts toward totalcount but not toward i. Its
                            ' letter stays in the run, so once the run reaches the tier limit the
                            ' next repeat is kept. Example: with 5000 points and small steps, at
                            ' most 8 repeats in a row are dropped.
                            Continue For
                        Else
                            listofdateTime.Add(dt)
                            listofValue.Add(value)
                            SBTempAppendedValue.Length = 0
                        End If

                    ElseIf (NodeData.Count >= 60000) Then
                        If ((SBTempAppendedValue.Length < 90) And (SBTempAppendedValue.ToString().Contains("A") Or SBTempAppendedValue.ToString().Contains("B") Or SBTempAppendedValue.ToString().Contains("C") Or SBTempAppendedValue.ToString().Contains("D"))) Then
                            totalcount = totalcount + 1
                            Continue For
                        Else
                            listofdateTime.Add(dt)
                            listofValue.Add(value)
                            SBTempAppendedValue.Length = 0
                        End If
                    ElseIf (NodeData.Count >= 30000) Then
                        If ((SBTempAppendedValue.Length < 60) And (Not SBTempAppendedValue.ToString().Contains("D")) And (SBTempAppendedValue.ToString().Contains("A") Or SBTempAppendedValue.ToString().Contains("B") Or SBTempAppendedValue.ToString().Contains("C"))) Then
                            totalcount = totalcount + 1
                            Continue For
                        Else
                            listofdateTime.Add(dt)
                            listofValue.Add(value)
                            SBTempAppendedValue.Length = 0
                        End If
                    ElseIf (NodeData.Count >= 15000) Then
                        If ((SBTempAppendedValue.Length < 30) And (Not SBTempAppendedValue.ToString().Contains("C")) And (Not SBTempAppendedValue.ToString().Contains("D")) And (SBTempAppendedValue.ToString().Contains("A") Or SBTempAppendedValue.ToString().Contains("B"))) Then
                            totalcount = totalcount + 1
                            Continue For
                        Else
                            listofdateTime.Add(dt)
                            listofValue.Add(value)
                            SBTempAppendedValue.Length = 0
                        End If
                    ElseIf (NodeData.Count >= 7000) Then
                        If ((SBTempAppendedValue.Length < 20) And (Not SBTempAppendedValue.ToString().Contains("C")) And (Not SBTempAppendedValue.ToString().Contains("D")) And (SBTempAppendedValue.ToString().Contains("A") Or SBTempAppendedValue.ToString().Contains("B"))) Then
                            totalcount = totalcount + 1
                            Continue For
                        Else
                            listofdateTime.Add(dt)
                            listofValue.Add(value)
                            SBTempAppendedValue.Length = 0
                        End If
                    ElseIf (NodeData.Count >= 3000) Then
                        If ((SBTempAppendedValue.Length < 8) And (Not SBTempAppendedValue.ToString().Contains("C")) And (Not SBTempAppendedValue.ToString().Contains("D")) And (SBTempAppendedValue.ToString().Contains("A") Or SBTempAppendedValue.ToString().Contains("B"))) Then
                            totalcount = totalcount + 1
                            Continue For
                        Else
                            listofdateTime.Add(dt)
                            listofValue.Add(value)
                            SBTempAppendedValue.Length = 0
                        End If
                    Else
                        If ((SBTempAppendedValue.Length < 4) And (SBTempAppendedValue.ToString().Contains("A") Or SBTempAppendedValue.ToString().Contains("B"))) Then
                            totalcount = totalcount + 1
                            Continue For
                        Else
                            listofdateTime.Add(dt)
                            listofValue.Add(value)
                            SBTempAppendedValue.Length = 0
                        End If
                    End If
                End If
                i = i + 1
                totalcount = totalcount + 1
            Next

            ' Keys come from the source dictionary, so they are distinct and Add cannot fail here.
            ' After an error, whatever was added before it is returned.
            For i = 0 To listofValue.Count - 1
                CompressedData.Add(listofdateTime(i), listofValue(i))
            Next

        Catch ex As Exception
            Log("GetCompressedData Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return CompressedData
    End Function

    ''' <summary>
    ''' Returns MaxValue - MinValue of the node, converted to Integer with VB rounding, after
    ''' reloading the whole node table. An unknown NodeID returns 0. NodeID 0 matches the first
    ''' empty slot of the array unless a real node 0 comes first, and also gives 0.
    ''' </summary>
    Public Function GetNodeIDDelta(ByVal NodeID As Integer) As Integer
        Try
            Dim Nodes As NodeInfo() = GetNodeInfoListFromDB()
            Dim i As Integer
            For i = 0 To Nodes.Length - 1
                If NodeID = Nodes(i).NodeID Then
                    Return Nodes(i).MaxValue - Nodes(i).MinValue
                End If
            Next
        Catch ex As Exception
            Log("GetNodeIDDelta() Error;" + ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Counts the Nodestatus rows of the given nodes between the two timestamps by reading every
    ''' row. The IDs are Integers, so the IN list is built from plain numbers. The dates go in as
    ''' string parameters that SQL Server converts.
    ''' </summary>
    Public Function GetTotalRowCountForNodeStatus(ByVal NodeIDListCol As List(Of Integer), ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim ConnectionString As String

        Dim count As Integer = 0
        Dim NodeIDList As New StringBuilder
        For count = 0 To NodeIDListCol.Count - 1
            NodeIDList.Append(NodeIDListCol(count))
            If count < NodeIDListCol.Count - 1 Then
                NodeIDList.Append(",")
            End If
        Next
        ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim selectStringNodeID As String = ""
        Dim ListNodeID As List(Of Integer) = New List(Of Integer)
        selectStringNodeID = "SELECT [BatteryStatus]  FROM [dbo].[Nodestatus]  where NodeID in(" & NodeIDList.ToString() & ") and timestamp between @STDatetime and @EndDatetime"
        Try

            Using SQLConn = New SqlConnection(ConnectionString)
                SQLConn.Open()

                Dim SQLCmd = New SqlCommand(selectStringNodeID, SQLConn)
                SQLCmd.Parameters.AddWithValue("@STDatetime", STDatetime)
                SQLCmd.Parameters.AddWithValue("@EndDatetime", EndDatetime)
                Dim dr As SqlClient.SqlDataReader = SQLCmd.ExecuteReader
                ' Exit Try leaves the Using block, which disposes the connection and the reader
                ' with it.
                If dr.HasRows = False Then
                    count = 0
                    Exit Try
                End If
                count = 0
                While dr.Read()
                    count = count + 1
                End While
                SQLConn.Close()
            End Using
        Catch ex As Exception
            Log("GetTotalRowCountForNodeStatus() error " & ex.Message, "TALVITRAWebApp", "CGlobal.aspx.vb")
            WriteToEventLog("GetTotalRowCountForNodeStatus() error - " & ex.Message, EventLogEntryType.Error)
        End Try

        Return count
    End Function


    ''' <summary>
    ''' True when NodeSettings has a row with this NodeID. The ID is an Integer, so its text form
    ''' contains only digits and an optional minus sign.
    ''' </summary>
    Public Function IsNodeIDExists(ByVal NodeID1 As Integer) As Boolean
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "SELECT [NodeID] FROM [dbo].[NodeSettings] where NodeID=" & NodeID1
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            Dim NodeID As Integer
            While myReader.Read()
                NodeID = myReader(0)
                If NodeID = NodeID1 Then
                    FlagFound = True

                End If
            End While
            SQLConn.Close()
            If FlagFound = True Then
                Return FlagFound
            End If
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("IsNodeIDExists()-" & ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return FlagFound
    End Function

    ''' <summary>
    ''' The CASE gives 'TRUE' for rows of this device marked WSTM. With no matching row,
    ''' ExecuteScalar returns Nothing, which does not equal "TRUE", so the method returns False.
    ''' Errors also give False.
    ''' </summary>
    Public Function IsWSTMDeviceIDExists(ByVal DeviceID As Integer) As Boolean
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "SELECT CASE When NS.DeviceID=" & DeviceID & " THEN 'TRUE' Else '' END FROM [dbo].[NodeSettings] NS where NS.DeviceID=" & DeviceID & " and NS.DeviceDetail='WSTM'"
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            If cmd.ExecuteScalar() = "TRUE" Then
                FlagFound = True
            End If

            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("IsDeviceIDExists()-" & ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return FlagFound
    End Function
    ''' <summary>
    ''' Fills Value1 with the latest reading column and Value2 with the node temperature at that
    ''' timestamp. Reading3, Reading4 or Reading5 is chosen by how far NodeID is from DeviceID, in
    ''' either direction. Any distance other than 0, 1 or 2 leaves the column name empty, and the
    ''' resulting SQL error is logged. When no row comes back, or an error occurs, both outputs keep
    ''' the values the caller passed in.
    ''' </summary>
    Public Sub GetOffsetValueForNode(ByVal NodeID As Integer, ByVal DeviceID As Integer, ByRef Value1 As Double, ByRef Value2 As Double)
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim OffsetStr As String = ""

        If Math.Abs(DeviceID - NodeID) = 0 Then
            OffsetStr = "WR.Reading3"
        ElseIf Math.Abs(DeviceID - NodeID) = 1 Then
            OffsetStr = "WR.Reading4"
        ElseIf Math.Abs(DeviceID - NodeID) = 2 Then
            OffsetStr = "WR.Reading5"
        End If

        ' The UNION adds the newest LastReadings row of the same ID. UNION removes duplicate rows
        ' and gives no order, so which row the loop below reads last, and therefore writes, is not
        ' fixed.
        Dim strselectqueery As String = "SELECT * from (SELECT * from (SELECT Top(1) " & OffsetStr & ", NSH.Temperature FROM [dbo].[WTRLastReadings] WR  JOIN [dbo].[WTRNode_status_and_Health] NSH ON NSH.Timestamp=WR.Timestamp " & " where WR.NodeID=" & DeviceID & " order by WR.[timestamp] desc ) as tmp1 " & " UNION SELECT * from (SELECT Top(1) WR.Reading, NSH.Temperature FROM [dbo].[LastReadings] WR  JOIN [dbo].[WTRNode_status_and_Health] NSH ON NSH.Timestamp=WR.Timestamp " & " where WR.NodeID=" & DeviceID & " order by WR.[timestamp] desc ) as tmp2 ) as tmpTable"
        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeID As List(Of Integer) = New List(Of Integer)
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            While myReader.Read()
                Value1 = myReader(0)
                Value2 = myReader(1)
            End While
            myReader.Close()
            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetOffsetValueForNode() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the last inlet, outlet and cold-junction temperatures of the device from
    ''' WSTMLastReadings. With no row, the ByRef arguments keep their incoming values; with several
    ''' rows, the last row read wins.
    ''' </summary>
    Public Sub GetWSTMOnePointCalValueForDevice(ByVal DeviceID As Integer, ByRef InletMeasuredValue As Double, ByRef OutletMeasuredValue As Double, ByRef ColdJunctionTemp As Double)
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim strselectqueery As String = "select InletTemp,OutletTemp,ColdJunctionTemp from dbo.WSTMLastReadings where deviceID= " & DeviceID

        Dim SQLConn As SqlConnection = Nothing

        Dim FlagFound As Boolean = False
        Dim ListNodeID As List(Of Integer) = New List(Of Integer)
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            While myReader.Read()
                InletMeasuredValue = myReader(0)
                OutletMeasuredValue = myReader(1)
                ColdJunctionTemp = myReader(2)
            End While
            myReader.Close()
            SQLConn.Close()
            strselectqueery = String.Empty
        Catch ex As Exception
            If SQLConn IsNot Nothing Then
                SQLConn.Close() 'reader not closed after exception 
            End If
            Log("GetWSTMOnePointCalValueForDevice() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the Units text of the node from a full reload of the node table. An unknown NodeID
    ''' reaches Return 0 in a String function, so the caller gets "0".
    ''' </summary>
    Public Function GetNodeIDUnits(ByVal NodeID As Integer) As String
        Try
            Dim Nodes As NodeInfo() = GetNodeInfoListFromDB()
            Dim i As Integer
            For i = 0 To Nodes.Length - 1
                If NodeID = Nodes(i).NodeID Then
                    Return Nodes(i).Units
                End If
            Next
        Catch ex As Exception
            Log("GetNodeIDDelta() Error;" + ex.Message, "TALVITRAWebApp", "Default.aspx.vb")
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Sets NodeIsDirty under HKLM\Software\Cypress to "1" when it currently reads as 0, and leaves
    ''' it alone when it is already non-zero. The key is opened writable, so the process needs write
    ''' rights there; a missing key, missing rights or a non-numeric value end in the catch and are
    ''' logged.
    ''' </summary>
    Public Sub NodeIsDirty()
        Log("Enter NodeIsDirty()", "TALVITRAWebApp", "CGlobal.vb")
        Try

            Dim LastCount As String
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Cypress", True)
            LastCount = key.GetValue("NodeIsDirty")
            ' LastCount is a String compared with a number, so VB converts it to a number first;
            ' "0" matches, and "1" does not.
            If LastCount = 0 Then
                key.SetValue("NodeIsDirty", "1", RegistryValueKind.String)
            End If
            key.Close()

        Catch ex As Exception
            Log("NodeIsDirty() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Log("Exit NodeIsDirty()", "TALVITRAWebApp", "CGlobal.vb")
    End Sub
    ''' <summary>
    ''' Same flag pattern as NodeIsDirty, applied to the OPCTagIsDirty value.
    ''' </summary>
    Public Sub OPCTagIsDirty()
        Log("Enter OPCTagIsDirty()", "TALVITRAWebApp", "CGlobal.vb")
        Try

            Dim LastCount As String
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Cypress", True)
            LastCount = key.GetValue("OPCTagIsDirty")
            If LastCount = 0 Then
                key.SetValue("OPCTagIsDirty", "1", RegistryValueKind.String)
            End If
            key.Close()

        Catch ex As Exception
            Log("OPCTagIsDirty() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Log("Exit OPCTagIsDirty()", "TALVITRAWebApp", "CGlobal.vb")
    End Sub

    ''' <summary>
    ''' Lets the response be cached publicly for one second. SetValidUntilExpires(True) makes the
    ''' server's output cache ignore client cache-control headers until that second has passed.
    ''' </summary>
    Public Sub SetPageCache(ByRef ASPage As System.Web.UI.Page)
        ASPage.Response.Cache.SetExpires(DateTime.Now.AddSeconds(1))
        ASPage.Response.Cache.SetCacheability(System.Web.HttpCacheability.Public)
        ASPage.Response.Cache.SetValidUntilExpires(True)
    End Sub
    ''' <summary>
    ''' Writes the node's SampleRateSec into SampleRate and also returns it. An unknown NodeID
    ''' returns 1 and leaves SampleRate as the caller passed it.
    ''' </summary>
    Public Function GetNodeSampleRate(ByVal NodeID As Integer, ByRef SampleRate As Integer) As Integer
        Try
            Dim Nodes As NodeInfo() = GetNodeInfoListFromDB()
            Dim i As Integer
            For i = 0 To Nodes.Length - 1
                If NodeID = Nodes(i).NodeID Then
                    SampleRate = Nodes(i).SampleRateSec
                    Return SampleRate
                End If
            Next
        Catch ex As Exception
            Log("GetNodeSampleRate() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Returns Modem_PhoneNum from SiteSettings. When there are several rows the last one read
    ''' wins, and with no rows the result is "". A NULL value cannot convert to String; it ends in
    ''' the catch and the value read so far is returned.
    ''' </summary>
    Public Function GetDeviceList() As String
        Dim ServerPhoneNumber As String = ""
        Dim ConnectionString As String
        ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim strSQL As String = ""
        strSQL = "SELECT Modem_PhoneNum from SiteSettings"
        Try
            Using SQLConn = New SqlConnection(ConnectionString)
                SQLConn.Open()
                Dim SQLCmd = New SqlCommand(strSQL, SQLConn)
                Dim dr As SqlClient.SqlDataReader = SQLCmd.ExecuteReader
                While dr.Read() = True
                    ServerPhoneNumber = dr(0)
                End While

                SQLConn.Close()
            End Using
        Catch ex As Exception
            Log("GetDeviceList() Error;" + ex.Message, "TALVITRAWebApp", "Masterpage.master.vb")
        End Try
        Return ServerPhoneNumber
    End Function
    ''' <summary>
    ''' Rebuilds a comma-separated ID list so it contains only integers and commas before it is
    ''' spliced into SQL. " 12, 7,,3 " gives "12,7,3": blank entries are dropped and spaces are
    ''' trimmed. A non-numeric entry makes Long.Parse throw, which leaves this method and lands in
    ''' the caller's catch, so the caller returns Nothing. An empty input gives "", and the
    ''' resulting empty IN list fails in SQL.
    ''' </summary>
    Private Function FormatIDList(ByVal NodeIDList As String) As String
        Dim ids As New List(Of String)
        For Each part As String In NodeIDList.Split(","c)
            If part.Trim() <> "" Then
                ids.Add(Long.Parse(part.Trim(), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", ids.ToArray())
    End Function

    Public Function GetDataForGraph(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String, Optional ByVal DataType As String = "") As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database

        Try
            ' "TALVITRAData_Arch" in any letter case selects the archive connection string; anything
            ' else uses the default database from configuration. Dates are passed as strings, so
            ' their format must be one SQL Server can convert.
            If UCase(DataType) = UCase("TALVITRAData_Arch") Then
                Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
            Else
                Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            End If

            Dim SQLQueryString As String

            ' Only the ID list is spliced in, after FormatIDList; the two dates stay parameters.
            SQLQueryString = "SELECT [timestamp],[Reading],[Description],NodeID, NodeDetail, Units FROM [dbo].[Readings_EngValue] where NodeID in (" & FormatIDList(NodeIDList) & " ) and timestamp between @StartDate and @EndDate"

            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            ' Only the first table of the DataSet is returned; any failure is logged and gives
            ' Nothing.
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Status, temperature and radio diagnostics of the given nodes, read from the default database
    ''' only. The joins are inner joins on both NodeID and Timestamp, so a status row appears only
    ''' when a Diagnostic row has exactly the same timestamp.
    ''' </summary>
    Public Function GetDataForGraph_TALVITRA_BTRS(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String) As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Try
            Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            Dim SQLQueryString As String = ""
            SQLQueryString = "SELECT NS.timestamp,NS.[Expr1], NS.[Temperature], DN.Sequence, DN.RSSI0, NS.description, NS.NodeID, S.NodeDetail FROM [dbo].[Node_status_and_health] As NS JOIN dbo.Diagnostic as DN ON DN.NodeID = NS.NodeID and DN.Timestamp = NS.Timestamp JOIN dbo.NodeSettings as S ON NS.NodeID = s.NodeID " & " where NS.NodeID in (" & FormatIDList(NodeIDList) & " ) and NS.timestamp between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_TALVITRA_BTRS() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sequence and RSSI0 diagnostics of the given nodes, with each node's description from
    ''' NodeSettings, read from the default database.
    ''' </summary>
    Public Function GetDataForGraph_WBM_BTRS(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String) As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Try
            Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            Dim SQLQueryString As String = ""

            SQLQueryString = "SELECT DN.timestamp, DN.Sequence, DN.RSSI0,NS.description,DN.NodeID FROM [dbo].[Diagnostic] As DN JOIN dbo.Nodesettings as NS ON DN.NodeID = NS.NodeID " & " where DN.NodeID in (" & FormatIDList(NodeIDList) & " ) and DN.timestamp between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WBM_BTRS() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The aliases rename RSSI, Name and DeviceID to RSSI0, description and NodeID, so this table
    ''' has the same column names as the other diagnostic queries even though it is keyed by
    ''' DeviceID.
    ''' </summary>
    Public Function GetDataForGraph_WSTM_BTRS(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String) As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database

        Try
            Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            Dim SQLQueryString As String = ""
            SQLQueryString = "select [timestamp],[Expr1], [Expr2], [Sequence], [RSSI] as RSSI0,[Name] as description,[DeviceID] as NodeID from [dbo].WSTMReadings_engValue where DeviceID in ( " & FormatIDList(NodeIDList) & " ) and timestamp between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WSTM_BTRS() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same shape as the TALVITRA diagnostic query, but reads WTRNode_status_and_health and has no
    ''' NodeDetail column; it too requires matching Diagnostic timestamps.
    ''' </summary>
    Public Function GetDataForGraph_WFM_BTRS(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String) As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Try
            Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            Dim SQLQueryString As String = ""
            SQLQueryString = "SELECT NS.timestamp,NS.[Expr1], NS.[Temperature], DN.Sequence, DN.RSSI0,NS.description,NS.NodeID FROM [dbo].[WTRNode_status_and_health] As NS JOIN dbo.Diagnostic as DN ON DN.NodeID = NS.NodeID and DN.Timestamp = NS.Timestamp " & " where NS.NodeID in ( " & FormatIDList(NodeIDList) & " ) and NS.timestamp between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WFM_BTRS() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reading1 to Reading3 of UPS nodes over a time range. The archive database is chosen when
    ''' DataType matches "TALVITRAData_Arch" in any letter case.
    ''' </summary>
    Public Function GetDataForGraph_WBM(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String, Optional ByVal DataType As String = "") As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database

        Try
            If (UCase(DataType) = UCase("TALVITRAData_Arch")) Then
                Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
            Else
                Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            End If

            Dim SQLQueryString As String = ""
            SQLQueryString = "Select TimeStamp, Reading1,Reading2,Reading3, Description,NodeID  from dbo.WTRUPSReadings_EngValue   where NodeID in (" & FormatIDList(NodeIDList) & ") and  Timestamp between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WBM() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Current readings of UPS nodes over a time range, with the same case-insensitive archive
    ''' choice as GetDataForGraph_WBM.
    ''' </summary>
    Public Function GetDataForGraph_WBC(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String, Optional ByVal DataType As String = "") As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database

        Try
            If (UCase(DataType) = UCase("TALVITRAData_Arch")) Then
                Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
            Else
                Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            End If

            Dim SQLQueryString As String = ""
            SQLQueryString = "Select TimeStamp, Reading, Description,NodeID  from dbo.WTRUPSCurrent_Readings_EngValue   where NodeID in (" & FormatIDList(NodeIDList) & ") and  Timestamp between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WBC() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Latest first reading of each listed node, with its limit flags and the UCL and LCL of that
    ''' same node. There is no time filter.
    ''' </summary>
    Public Function GetDataForGraph_WBM_LastReading1(ByVal NodeIDList As String) As DataTable
        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            Dim SQLQueryString As String = ""
            SQLQueryString = "select NR.Timestamp, NR.Reading1, NR.Above_UCL1,NR.Below_LCL1,NS.UCL,NS.LCL,NR.NodeID,NR.Description  from WTRUPSLastReadings NR  join Nodesettings NS on NS.NodeID=NR.NodeID where NR.NodeID in (" & FormatIDList(NodeIDList) & ")"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WBM_LastReading1() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Second reading, with the limits taken from the node whose ID is one higher. For example, the
    ''' row of node 40 carries the UCL and LCL of node 41.
    ''' </summary>
    Public Function GetDataForGraph_WBM_LastReading2(ByVal NodeIDList As String) As DataTable
        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            Dim SQLQueryString As String = ""
            SQLQueryString = "select NR.Timestamp, NR.Reading2, NR.Above_UCL2,NR.Below_LCL2,NS.UCL,NS.LCL,NR.NodeID,NR.Description  from WTRUPSLastReadings NR  join Nodesettings NS on NS.NodeID=NR.NodeID+1 where NR.NodeID in (" & FormatIDList(NodeIDList) & ")"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WBM_LastReading2() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Third reading, with the limits taken from the node two IDs higher. Its errors are logged
    ''' under the LastReading2 label.
    ''' </summary>
    Public Function GetDataForGraph_WBM_LastReading3(ByVal NodeIDList As String) As DataTable
        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            Dim SQLQueryString As String = ""
            SQLQueryString = "select NR.Timestamp, NR.Reading3, NR.Above_UCL3,NR.Below_LCL3,NS.UCL,NS.LCL,NR.NodeID,NR.Description  from WTRUPSLastReadings NR  join Nodesettings NS on NS.NodeID=NR.NodeID+2 where NR.NodeID in (" & FormatIDList(NodeIDList) & ")"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WBM_LastReading2() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Flow readings over a time range. Reading4 is turned into a number using the NodeDetail of
    ''' the node three IDs higher. For 'BINARY-O/C', OPEN gives 1 and CLOSE gives 0. For
    ''' 'BINARY-C/O' the mapping is reversed, and any other combination gives 0. The inner join
    ''' leaves out readings whose node at ID + 3 does not exist.
    ''' </summary>
    Public Function GetDataForGraph_WFM(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String, Optional ByVal DataType As String = "") As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database

        Try
            If (UCase(DataType) = UCase("TALVITRAData_Arch")) Then
                Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
            Else
                Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            End If

            Dim SQLQueryString As String = ""
            SQLQueryString = "Select RE.[TimeStamp],RE.Reading1, RE.Reading2, " &
                             " case " &
                             " when (NS1.Nodedetail='BINARY-O/C') and (RE.Reading4='OPEN') " &
                             " then 1 " &
                             " when (NS1.Nodedetail='BINARY-O/C') and (RE.Reading4='CLOSE') " &
                             " then 0 " &
                             " when (NS1.Nodedetail='BINARY-C/O') and (RE.Reading4='OPEN') " &
                             " then 0 " &
                             " when (NS1.Nodedetail='BINARY-C/O') and (RE.Reading4='CLOSE') " &
                             " then 1 " &
                             " else 0 " &
                             " End " &
                             " as Reading4, " &
                             " RE.Reading5, RE.Description, RE.NodeID from dbo.WTRReadings_EngValue RE " &
                             " Join dbo.NodeSettings NS1 " &
                             " ON NS1.NodeID = RE.NodeID+3 " &
                             " where RE.NodeID in (" & FormatIDList(NodeIDList) & ") and " & " RE.[Timestamp] between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WFM() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' WSTM inlet, outlet and delta temperatures over a time range. The IDs in the list are matched
    ''' against DeviceID, not NodeID.
    ''' </summary>
    Public Function GetDataForGraph_WSTM(ByVal NodeIDList As String, ByVal StartDate As String, ByVal EndDate As String, Optional ByVal DataType As String = "") As DataTable
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database

        Try
            If (UCase(DataType) = UCase("TALVITRAData_Arch")) Then
                Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
            Else
                Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            End If

            Dim SQLQueryString As String = ""
            SQLQueryString = "Select [TimeStamp],InletTemp, OutletTemp, DeltaTemp, Name, DeviceID  from dbo.WSTMReadings_EngValue  where DeviceID in (" & FormatIDList(NodeIDList) & ") and  [Timestamp] between @StartDate and @EndDate"
            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SQLQueryString)
            Database.AddInParameter(dbCmd, "@StartDate", DbType.String, StartDate)
            Database.AddInParameter(dbCmd, "@EndDate", DbType.String, EndDate)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Log("GetDataForGraph_WSTM() Error;" + ex.Message, "TALVITRAWebApp", "CGlobal.vb")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Checks the dates in order: start after end, start before the fixed lower bound, end before
    ''' that bound, then either date more than one day after now. The first failing check sets
    ''' ErrorMessage and returns False. Equal start and end dates pass. The strings are converted to
    ''' Date with the current culture, and a string that cannot convert throws from this method
    ''' instead of returning False.
    ''' </summary>
    Public Function ValidateDate(ByVal StartDate As String, ByVal EndDate As String, ByRef ErrorMessage As String) As Boolean
        Dim en As Date = EndDate
        Dim st As Date = StartDate
        ' This literal is also converted with the current culture, so which date the bound stands
        ' for depends on that culture.
        Dim FixDate As Date = "12/3/1971"
        ErrorMessage = ""
        If st.CompareTo(en) = 1 Then    '1 is for after
            ErrorMessage = "Start Date must be before the End Date."
            Return False
        ElseIf st.CompareTo(FixDate) = -1 Then
            ErrorMessage = "Invalid Start Date."
            Return False
        ElseIf en.CompareTo(FixDate) = -1 Then
            ErrorMessage = "Invalid End Date."
            Return False
        ElseIf st.CompareTo(Now().AddDays(1)) = 1 Or en.CompareTo(Now().AddDays(1)) = 1 Then ' date from the future
            ErrorMessage = "Start Date or End Date cannot be from the future date. "
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' True when AlarmProfiles has no row with this ID, so the ID can be treated as new. On a
    ''' database error the flag keeps whatever value it had, which is True if no row was read.
    ''' </summary>
    Public Function IsAlarmProfileIDNew(ByVal AlarmProfileID As Integer) As Boolean
        Dim ConnectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim strselectqueery As String = "Select AlarmProfileID from dbo.AlarmProfiles where AlarmProfileID=" & AlarmProfileID
        Dim SQLConn As SqlConnection = Nothing
        Dim FlagNew As Boolean = True
        Try

            SQLConn = New SqlConnection(ConnectionString)
            SQLConn.Open()

            Dim cmd As SqlCommand = New SqlCommand(strselectqueery, SQLConn)
            Dim myReader As SqlDataReader = cmd.ExecuteReader()
            While myReader.Read()
                FlagNew = False
            End While
            SQLConn.Close()
        Catch ex As Exception
            SQLConn.Close()
            Log("IsAlarmProfileIDNew Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return FlagNew
    End Function

    ''' <summary>
    ''' name sets the UI culture, which may be a neutral culture. locale goes through
    ''' CreateSpecificCulture, so a neutral name such as "fr" becomes a specific culture usable for
    ''' formatting. Both apply only to the current thread and change how Log, ValidateDate and the
    ''' number formatting here read and write dates and numbers.
    ''' </summary>
    Public Sub SetCulture(ByVal name As String, ByVal locale As String)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(name)
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(locale)
    End Sub

    Public Function GetDBSelectResult(ByVal SelectQuery As String, Optional ByVal DataType As String = "") As DataTable
        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
            ' This match is case-sensitive, unlike the graph methods, which accept "TALVITRAData_Arch"
            ' in any case. The query text runs exactly as given.
            If (DataType) = "TALVITRAData_Arch" Then
                Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
            Else
                Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            End If

            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SelectQuery)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Dim dt As DataTable
            dt = ds.Tables(0)
            ' Returns the first table of the result; on failure, logs it and returns Nothing.
            ' GetNodeIDListFromDescription and the filtered GetNodeInfoListFromDB depend on that
            ' Nothing to reach their own catch blocks.
            Return dt
        Catch ex As Exception
            Log("GetDBSelectResult() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same database choice as GetDBSelectResult, but returns the whole DataSet, so a batch with
    ''' several result sets keeps every table. Errors are logged under the GetDBSelectResult label.
    ''' </summary>
    Public Function GetDBSelectResult_DS(ByVal SelectQuery As String, Optional ByVal DataType As String = "") As DataSet
        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
            If (DataType) = "TALVITRAData_Arch" Then
                Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString_Arch").ConnectionString)
            Else
                Database = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase
            End If

            Dim dbCmd As DbCommand = Database.GetSqlStringCommand(SelectQuery)
            Dim ds As DataSet = Nothing
            ds = Database.ExecuteDataSet(dbCmd)
            Return ds
        Catch ex As Exception
            Log("GetDBSelectResult() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unpacks a four-field LoRa ID into text "a/b/c/d": a is bits 21–23, b is bits 16–20, c is
    ''' bits 8–15 and d is bits 0–7; higher bits are ignored. Example: 4524551 =
    ''' (2&lt;&lt;21)|(5&lt;&lt;16)|(10&lt;&lt;8)|7 gives "2/5/10/7". GetLoRaDBNodeID reverses it.
    ''' </summary>
    Public Function GetLoRaNodeID(ByVal DeviceID As Integer) As String
        Try
            Dim Val As Integer
            Dim result As StringBuilder = New StringBuilder()
            Val = (DeviceID >> 16) And &HFF
            result.Append(((Val >> 5) And &H7).ToString())
            result.Append("/")
            result.Append(Val And &H1F)
            result.Append("/")
            Val = (DeviceID >> 8) And &HFF
            result.Append(Val.ToString())
            result.Append("/")
            Val = DeviceID And &HFF
            result.Append(Val)
            Return result.ToString()
        Catch ex As Exception
            Log("GetLoRaNodeID() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return Nothing
    End Function

    Public Function GetLoRaDBNodeID(ByVal NodeID As String) As Integer
        Try
            Dim NodeIDNameArray As String()
            Dim Val3 As Integer

            NodeIDNameArray = NodeID.Split("/")
            ' The fields are shifted and ORed without masking, so a field wider than its slot
            ' spills into the neighbouring bits; a second field of 40 sets bits 19 and 21.
            ' "2/5/10/7" gives 4524551. Fewer than four parts, a non-numeric part, or a result
            ' beyond the Integer range throws, and the method returns 0.
            Val3 = (CLng(NodeIDNameArray(0)) << 21) Or (CLng(NodeIDNameArray(1)) << 16) Or (CLng(NodeIDNameArray(2)) << 8) Or CLng(NodeIDNameArray(3))
            Return Val3
        Catch ex As Exception
            Log("GetLoRaDBNodeID() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Unpacks the six-field layout into text "f0/f1/f2/f3/f4/f5". The middle byte (bits 8–15, held
    ''' in Byte2) supplies f0 from bits 0–2, f4 from bits 3–5, f1 from bit 6 plus 1, and f3 from bit
    ''' 7. f2 is the low 6 bits of the top byte followed by the low byte, giving 0–16383, and f5 is
    ''' the top 2 bits of the top byte. Example: 4451304 (0x43EBE8) gives "3/2/1000/1/5/1".
    ''' </summary>
    Public Function GetLoRaNodeID_NewScheme(ByVal DeviceID As Integer) As String
        Try
            Dim Byte0, Byte2 As Byte
            Dim result As StringBuilder = New StringBuilder()

            Byte0 = (DeviceID >> 16) And &HFF
            Byte2 = (DeviceID >> 8) And &HFF

            result.Append((Byte2) And &H7)
            result.Append("/")
            result.Append(((Byte2 >> 6) And &H1) + 1)
            result.Append("/")
            result.Append(((Byte0 And &H3F) << 8) + (DeviceID And &HFF))
            result.Append("/")
            result.Append((Byte2 >> 7) And &H1)
            result.Append("/")
            result.Append((Byte2 >> 3) And &H7)
            result.Append("/")
            result.Append((Byte0 >> 6) And &H3)
            Return result.ToString()
        Catch ex As Exception
            Log("GetLoRaNodeID_NewScheme() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Short form "f2_f5" of the same layout, with f2 as the 14-bit number and f5 as the top two
    ''' bits; 4451304 gives "1000_1". Here Byte2 holds the low byte, unlike in
    ''' GetLoRaNodeID_NewScheme. Errors are logged under the GetLoRaNodeID_NewScheme label.
    ''' </summary>
    Public Function GetLoRaOPCNodeID_NewScheme(ByVal DeviceID As Integer) As String
        Try
            Dim Byte0 As Byte
            Dim Byte2 As Byte
            Dim result As StringBuilder = New StringBuilder()

            Byte0 = (DeviceID >> 16) And &HFF
            Byte2 = DeviceID And &HFF

            result.Append(((Byte0 And &H3F) << 8) + Byte2)
            result.Append("_")
            result.Append((Byte0 >> 6) And &H3)
            Return result.ToString()
        Catch ex As Exception
            Log("GetLoRaNodeID_NewScheme() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Packs "f0/f1/f2/f3/f4/f5" back into an integer, the reverse of GetLoRaNodeID_NewScheme. Each
    ''' field is masked to its bits, so f1 values other than 1 or 2 keep only one bit.
    ''' "3/2/1000/1/5/1" gives 4451304. A missing or non-numeric part throws, and Return Nothing in
    ''' an Integer function gives 0.
    ''' </summary>
    Public Function GetLoRaDBNodeID_NewScheme(ByVal NodeID As String) As Integer
        Try
            Dim NodeIDNameArray As String()
            Dim Byte0, Byte1, Byte2 As Integer
            Dim Val As Integer
            NodeIDNameArray = NodeID.Split("/")

            Byte0 = (CLng(NodeIDNameArray(5)) << 6) And &HC0
            Byte0 = Byte0 Or ((CLng(NodeIDNameArray(2)) >> 8) And &H3F)

            Byte1 = (CLng(NodeIDNameArray(3)) << 7) And &H80


            ' f1 is stored as f1 - 1 in one bit, so 1 and 2 become 0 and 1. The string minus
            ' number is converted implicitly.
            Byte1 = Byte1 Or (((NodeIDNameArray(1) - 1) << 6) And &H40)
            Byte1 = Byte1 Or ((CLng(NodeIDNameArray(4)) << 3) And &H38)
            Byte1 = Byte1 Or (CLng(NodeIDNameArray(0)) And &H7)

            Byte2 = CLng(NodeIDNameArray(2)) And &HFF
            Val = (Byte0 << 16) Or (Byte1 << 8) Or (Byte2)

            Return Val
        Catch ex As Exception
            Log("GetLoRaDBNodeID() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return Nothing
    End Function

    'Convert the Humidity/Ambient temperature value (EU) received from node to display in eng format
    'Returns humidity value in percentage and temperature in Celsisus/Fahranheit like 40/72.2
    Public Function GetLoRaHumidityTempValue(ByVal Reading As Decimal, ByVal IsCelsius As Boolean) As String
        Try
            ' Convert.ToInt64 rounds the Decimal first. Bits from 8 upward carry the temperature
            ' in tenths of a degree as a signed 16-bit value, and the low byte carries humidity.
            ' Example: 60200 = (235<<8)|40 gives 23.5 °C and 40%, shown as "40% / 23.5", or "40% /
            ' 74.3" in Fahrenheit.
            Dim temp As Decimal = (Convert.ToInt64(Reading)) >> 8
            Dim humidity As Integer
            ' Values of 0x8000 and above are negative in 16-bit two's complement. 65486 becomes
            ' -50, which is -5.0 degrees.
            If (temp >= &H8000) Then
                temp = temp - &H10000
            End If
            temp = temp / 10
            If (Not IsCelsius) Then
                temp = 32 + (Convert.ToDouble(temp) * 1.8)
            End If
            humidity = (Convert.ToInt64(Reading)) And &HFF
            ' FormatNumber uses the current culture for the decimal mark and grouping.
            Return humidity.ToString() & "% / " & FormatNumber(temp, 1)

        Catch ex As Exception
            Log("GetLoRaHumidityTempValue() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return Nothing
    End Function
    'Convert the Humidity/Ambient temperature value (EU) received from node to display in eng format
    'Returns humidity value in percentage and temperature in Celsisus/Fahranheit like 40/72
    Public Function GetLoRaHumidityTempLimit(ByVal Reading As Decimal, ByVal IsCelsius As Boolean) As String
        Try
            ' Small values are not decoded. 0 gives "0 / 0", and any value above 0 up to 100 is
            ' shown as a plain percentage against 100, so 45 gives "45 / 100". Larger values are
            ' decoded like GetLoRaHumidityTempValue and rounded to whole degrees, so 60200 gives
            ' "40 / 24".
            If (Reading = 0) Then
                Return "0 / 0"
            ElseIf (Reading > 0) And (Reading <= 100) Then
                Return Reading.ToString() & " / 100"
            End If
            Dim temp As Decimal = (Convert.ToInt64(Reading)) >> 8
            Dim humidity As Integer
            If (temp >= &H8000) Then
                temp = temp - &H10000
            End If
            temp = temp / 10
            If (Not IsCelsius) Then
                temp = 32 + (Convert.ToDouble(temp) * 1.8)
            End If
            humidity = (Convert.ToInt64(Reading)) And &HFF
            Return humidity.ToString() & " / " & FormatNumber(temp, 0)

        Catch ex As Exception
            Log("GetLoRaHumidityTempLimit() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Humidity is the low byte after rounding to Int64, so 60200 gives 40. A value outside the
    ''' Int64 range throws and gives 0.
    ''' </summary>
    Public Function GetLoRaHumidityValue(ByVal Reading As Decimal) As Integer
        Try
            Dim humidity As Integer
            humidity = (Convert.ToInt64(Reading)) And &HFF
            Return humidity
        Catch ex As Exception
            Log("GetLoRaHumidityValue() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return 0
    End Function
    'Convert the Ambient temperature value (EU) received from node to display in eng format
    'Returns temperature in Celsisus/Fahranheit
    Public Function GetLoRaTempValue(ByVal Reading As Decimal, ByVal IsCelsius As Boolean) As Decimal
        Dim temp As Decimal
        Try
            ' Same signed tenths-of-a-degree decoding as GetLoRaHumidityTempValue. The Fahrenheit
            ' step is done in Double and stored back as Decimal. Example: 60200 gives 23.5 °C or
            ' 74.3 °F, and any error gives 0.
            temp = (Convert.ToInt64(Reading)) >> 8
            If (temp >= &H8000) Then
                temp = temp - &H10000
            End If
            temp = temp / 10
            If Not IsCelsius Then
                temp = 32 + (Convert.ToDouble(temp) * 1.8)
            End If
            Return temp
        Catch ex As Exception
            Log("GetLoRaTempValue() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return 0
    End Function

    'Convert the Ambient temperature limit (EU) received from node to display in eng format
    'Returns temperature in Celsisus/Fahranheit
    Public Function GetLoRaTempLimit(ByVal Reading As Decimal, ByVal IsCelsius As Boolean) As Decimal
        Dim temp As Decimal
        Try

            ' Values from 0 to 100 are returned unchanged, with no Fahrenheit conversion even when
            ' IsCelsius is False. Only values outside that range are decoded as packed
            ' temperature, so 60200 gives 23.5. Errors are logged under the GetLoRaTempValue label
            ' and give 0.
            If (Reading >= 0) And (Reading <= 100) Then
                Return Reading
            Else

                temp = (Convert.ToInt64(Reading)) >> 8
                If (temp >= &H8000) Then
                    temp = temp - &H10000
                End If
                temp = temp / 10
                If Not IsCelsius Then
                    temp = 32 + (Convert.ToDouble(temp) * 1.8)
                End If
            End If
            Return temp
        Catch ex As Exception
            Log("GetLoRaTempValue() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return 0
    End Function

End Class
