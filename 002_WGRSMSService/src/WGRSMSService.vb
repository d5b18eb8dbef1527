Imports Microsoft.Win32
Imports TextLogger
Imports System.Text

''' <summary>
''' The service is registered under the ServiceName set in InitializeComponent, not under this class
''' name, so any installer must use that same name.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class WGRSMSService
    Inherits System.ServiceProcess.ServiceBase
    '////////////////////////////////////////////////////////////////
    '//
    '// Summary:
    '//    Main class for checking for new SMS commands. 
    '//
    '////////////////////////////////////////////////////////////////

    Private Const MODULE_NAME As String = "WGRSMSService"

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block runs the base Dispose even if disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New WGRSMSService}

        ' Run blocks until every service in the array has stopped, so nothing placed after it runs
        ' while the service is up.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <summary>
    ''' Held in a field so the timer stays referenced; a timer reachable only from a local can be
    ''' collected and stop firing. Its callbacks run on thread-pool threads, and a new one starts
    ''' each period whether or not the previous one has returned.
    ''' </summary>
    Private workTimer As System.Threading.Timer

    ' Held by the pass in progress; a tick that finds it taken skips its pass.
    Private pollLock As New Object

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'BBS_SMSService
        '
        Me.ServiceName = "BBS_SMSService"

    End Sub

#End Region
    Private Sub Initialize()
        'Get logging information from registry:
        Dim key As Microsoft.Win32.RegistryKey
        ' If this key is absent, OpenSubKey returns Nothing and the first GetValue throws. Callers
        ' catch that, and in OnStart no timer is then created.
        key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", False)

        Dim filePath As String
        filePath = key.GetValue("SMSServiceLogFileName")
        ' A missing registry value comes back as Nothing, which VB compares equal to "", so a
        ' missing and an empty value both fall back to the default.
        If filePath = "" Then
            filePath = "C:\Program Files\JalviNix\WGRSMSService_Log.txt"
        End If

        ' Assign the SMS polling time settings from registry
        SMS_POLL_TIME = key.GetValue("SMSServicePollingInterval")
        Dim logFileSize As Long = key.GetValue("SMSServiceLogFileSize")

        'set SMSCode from registry
        SMSCode = key.GetValue("SMS_Code")
        If SMSCode = "" Then
            SMSCode = "CYWGR"
        End If

        key.Close()
        ' The log is initialised only after the registry is read, because its path and size come
        ' from there.
        _logData.Init(MODULE_NAME, filePath, logFileSize)

        Dim strVersion As New StringBuilder
        strVersion.Append(My.Application.Info.ProductName)
        strVersion.Append(";")
        strVersion.Append(My.Application.Info.Version)
        _logData.Log(strVersion.ToString, MODULE_NAME, clsLog._logLevelType.LOG_TRACE)

        ' Log some registry values:
        _logData.Log("filePath=" & filePath, MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
        _logData.Log("SMS_POLL_TIME=" & SMS_POLL_TIME, MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
        _logData.Log("SMSServiceLogFileSize=" & logFileSize, MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
    End Sub

    ''' <summary>
    ''' Runs a single pass without the timer. Initialize must run first because the pass relies on
    ''' the settings and log it prepares.
    ''' </summary>
    Public Sub ExecuteTask()
        Try
            Initialize()
            OnTimedEvent()
        Catch ex As Exception
            _logData.WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Exceptions are written to the event log and thrown again, so the service fails to start
    ''' when no timer was created.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        _logData.Log("OnStart()", MODULE_NAME, clsLog._logLevelType.LOG_TRACE)

        Try
            Initialize()

            ' Create the timer and instruct it to fire every SMS_POLL_TIME milliseconds:
            Dim timerDelegate As Threading.TimerCallback = AddressOf PollProcess
            ' SMS_POLL_TIME is both the first delay and the period. A value of 0 makes the
            ' callback run once immediately and never repeat.
            workTimer = New System.Threading.Timer(timerDelegate, Nothing, SMS_POLL_TIME, SMS_POLL_TIME)

        Catch ex As Exception
            _logData.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            Throw
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        ' Turn off the timer when the service is stopped:

        _logData.Log("OnStop()", MODULE_NAME, clsLog._logLevelType.LOG_TRACE)

        Try
            ' Dispose does not wait for a callback already in progress, so a pass can still be
            ' running after OnStop returns. If OnStart failed, workTimer is Nothing and this
            ' throws into the Catch.
            workTimer.Dispose()
        Catch ex As Exception
            _logData.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            workTimer = Nothing
        End Try

    End Sub

    Private AlarmLimit As Integer = 0
    Private SMSDataUpdated As Integer
    Private InternetEnabled As Integer

    ''' <summary>
    ''' These are created once per service instance and reused by every pass, so any state they hold
    ''' carries over between timer callbacks.
    ''' </summary>
    Dim _NodeInfo As New NodeInfoClass
    Dim _SMSInterface As New SMSInterfaceClass
    Dim _CmdProcessor As New CmdProcessorClass
    Dim _AlarmProcessor As New AlarmProcessorClass
    Dim _SiteSettings As New SiteSettingsClass

    ''' <summary>
    ''' An unhandled exception on a thread-pool thread ends the whole process, so everything thrown
    ''' from a pass is caught here.
    ''' </summary>
    Private Sub PollProcess(ByVal state As [Object])
        _logData.Log("Polling Interval Elapsed", MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
        If Not Threading.Monitor.TryEnter(pollLock) Then Exit Sub
        Try
            OnTimedEvent()
        Catch ex As Exception
            Dim strException As New System.Text.StringBuilder()

            ' Builds "message;inner;stack trace", leaving out any part that is empty or missing.
            If ex.Message <> "" Then strException.Append(ex.Message & ";")
            If Not ex.InnerException Is Nothing Then
                strException.Append(ex.InnerException.ToString & ";")

            End If

            If Not ex.StackTrace Is Nothing Then
                strException.Append(ex.StackTrace.ToString)
            End If

            _logData.Log(strException.ToString, MODULE_NAME, clsLog._logLevelType.LOG_ERROR)
            _logData.WriteToEventLog(ex.Message, EventLogEntryType.Error)
        Finally
            Threading.Monitor.Exit(pollLock)
        End Try
    End Sub
    ''' <summary>
    ''' Read again on every pass so changes to these values apply without restarting the service. A
    ''' missing SiteID or InternetEnabled converts to 0.
    ''' </summary>
    Private Sub ReadChangingRegistrySettings()
        Dim key As Microsoft.Win32.RegistryKey
        key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
        SiteID = CInt(key.GetValue("SiteID"))

        InternetEnabled = CInt(key.GetValue("InternetEnabled"))

        ' The limit is replaced only when the value is present and non-empty; otherwise the
        ' previous value is kept.
        If key.GetValue("Low_Batt_Voltage_Trip_Limit") <> "" Then BatteryVoltageTripLimit = CInt(key.GetValue("Low_Batt_Voltage_Trip_Limit"))

        key.Close()
    End Sub

    Private Sub OnTimedEvent()
        _logData.Log("Start OnTimedEvent()", MODULE_NAME, clsLog._logLevelType.LOG_TRACE)

        Dim _uploadSMS() As SMSInterfaceClass.SMSMessage = Nothing
        Dim messageCounter As Integer = 0
        Dim messageBoxCount As Integer = 0
        Dim responseString As String = ""

        ' Static locals keep their values between passes of this instance and start empty on the
        ' first pass.
        Static prevTimestamp As String = ""
        Static prevWTRFreezer_LastReadingTimestamp As String = ""

        Dim NodeID As Integer = 0

        '//////////////////////////////////
        ' Check for network status.
        ' If there is no network connection, then get out of here.

        If IsNetworkReady() = False Then
            _logData.Log("Network connection does not exist. No need to proceed.", MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
            _logData.Log("End OnTimedEvent()", MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
            ' When there is no network, the pass returns before settings are reread and before any
            ' command is marked handled, so pending commands are picked up on a later pass.
            Exit Sub

        End If

        '//////////////////////////////////

        Try

            ' This must run before any web call, since UpdateSMSCommand uses the SiteID read here.
            ReadChangingRegistrySettings()

            ' These changes to web server settings are OK, but only process a single site.
            _NodeInfo.ReadDB = False
            _NodeInfo.LoadNodeSettings()

            _SiteSettings.ReadDB = False
            _SiteSettings.LoadSiteSettings()

            ' Create the TALVITRA web service
            Dim ws As TALVITRAWebService.Service
            ws = New TALVITRAWebService.Service()

            ' If the proxy object is defined for this service:
            If ProxyObject IsNot Nothing Then
                ws.Proxy = ProxyObject
            End If

            ' Set the TALVITRA web service in the interface:
            _SMSInterface.SetTALVITRAWebService(ws)


            ' Enabling internet service
            ' If Web SMS is disabled, Read no SMS.
            If InternetEnabled = 0 Then
                ' With Web SMS disabled the count stays 0 and _uploadSMS stays Nothing, so the
                ' whole SMS block is skipped.
                messageBoxCount = 0
            Else
                _uploadSMS = _SMSInterface.Parse_WEBSMS(messageBoxCount, _SiteSettings)
            End If

            ' Clear the flag for the site's SMS command:
            If messageBoxCount = 0 Then
                _logData.Log("No SMS Command Message", MODULE_NAME, clsLog._logLevelType.LOG_DIAG)
            Else

                Dim commandString As String = ""                ' Passes the command to be cleared

                If _uploadSMS IsNot Nothing Then
                    ' The loop trusts messageBoxCount, not the array length, so indices 0 to
                    ' count-1 must exist in both _uploadSMS and _SiteSettings.Email. An exception
                    ' on a message (e.g. an unknown node) is logged, the message stays pending and
                    ' the loop goes on, so the sensor checks below still run.
                    For messageCounter = 1 To messageBoxCount
                      Try
                        If _uploadSMS(messageCounter - 1).Payload.Contains("RB") Or _uploadSMS(messageCounter - 1).Payload.Contains("RS") Then
                            Dim temp() = _uploadSMS(messageCounter - 1).Payload.Split("?")
                            ' The payload needs at least three "?"-separated parts. For example,
                            ' payload "A?RB?7" with phone number "P" gives "?RB?P,7".
                            commandString = "?" & temp(1) & "?" & _uploadSMS(messageCounter - 1).Phonenum & "," & temp(2)
                            ws.UpdateSMSCommand(SiteID, commandString)
                        End If

                        responseString = _CmdProcessor.ComposeResponse(_uploadSMS(messageCounter - 1).Payload, _NodeInfo, _SiteSettings)

                        ' Message i is answered to e-mail address i of the site settings; the
                        ' phone number plays no part in choosing the recipient.
                        _SMSInterface.Write_WEB_EMAIL(responseString, _SiteSettings.Email(messageCounter - 1), _SiteSettings)
                        If _uploadSMS(messageCounter - 1).Payload = "[?][?]?" Then
                            ' For this exact payload the command sent is "??" followed by the
                            ' phone number, for example "??P".
                            commandString = "??" & _uploadSMS(messageCounter - 1).Phonenum
                            ws.UpdateSMSCommand(SiteID, commandString)
                            _logData.Log(_uploadSMS(messageCounter - 1).Payload, MODULE_NAME, clsLog._logLevelType.LOG_DIAG)
                        Else
                            Dim temp() = _uploadSMS(messageCounter - 1).Payload.Split("?")
                            commandString = "?" & temp(1) & "?" & _uploadSMS(messageCounter - 1).Phonenum & "," & temp(2)
                            ws.UpdateSMSCommand(SiteID, commandString)
                            _logData.Log(_uploadSMS(messageCounter - 1).Payload, MODULE_NAME, clsLog._logLevelType.LOG_DIAG)
                        End If
                      Catch ex As Exception
                        _logData.LogException(ex, CStr(0))
                      End Try
                    Next messageCounter
                End If

            End If

            '********** Done parsing SMS
            '**********************************************************************
            '**********************************************************************
            '**********************************************************************

            Dim nodeTS As String = String.Empty

            ' Nodes with readings received
            Dim nodeDataList As New List(Of NodeInfoClass.NodeData)

            ' The NodeList entry for each NodeID must exist, because DeviceDetail is read from it
            ' for every reading.
            If _NodeInfo.NewReadingsReceived(prevTimestamp, nodeDataList) Then
                For Each nodeData As NodeInfoClass.NodeData In nodeDataList

                    NodeID = nodeData.NodeID
                    nodeTS = nodeData.Timestamp

                    _logData.Log("New TALVITRA/WTR Reading, NodeID " & nodeTS & ";" & NodeID, MODULE_NAME, clsLog._logLevelType.LOG_TRACE)

                    ' No longer need to check for initial reading. All calibrations and initial readings must be completed before passing to this service.

                    Select Case _NodeInfo.NodeList(NodeID).DeviceDetail
                        Case "WIFI_TALVITRA"
                            ' TALVITRA or WTR has been received
                            _AlarmProcessor.CheckWGRWIFIExceedance(nodeData, _NodeInfo, _SMSInterface, _SiteSettings)
                            Exit Select

                        Case "TALVITRA", "WTR"
                            ' If LoRa TALVITRA or WTR
                            If _NodeInfo.NodeList(NodeID).NodeDetail.Contains("LoRa") AndAlso _NodeInfo.NodeList(NodeID).NodeDetail.Contains("Humidity") Then
                                _AlarmProcessor.CheckHTExceedance(nodeData, _NodeInfo, _SMSInterface, _SiteSettings)
                            Else
                                _AlarmProcessor.CheckExceedance(nodeData, _NodeInfo, _SMSInterface, _SiteSettings)
                            End If
                            Exit Select
                        ' VB cases never fall through, so Exit Select only leaves early. Readings
                        ' from other device types are ignored.
                        Case Else
                            Exit Select
                    End Select

                Next
            End If

            nodeDataList.Clear()

            Dim nodeDataList2 As New List(Of NodeInfoClass.MultiChannelNodeData)

            ' This list tracks its position with its own static timestamp, separate from the one
            ' used above, so the two kinds of reading advance independently.
            If _NodeInfo.NewWTRReadingsReceived(prevWTRFreezer_LastReadingTimestamp, nodeDataList2) Then
                For Each nodeData As NodeInfoClass.MultiChannelNodeData In nodeDataList2

                    NodeID = nodeData.NodeID
                    nodeTS = nodeData.Timestamp

                    _logData.Log("New WFM/WSTM/WBM Reading, NodeID " & nodeTS & ";" & NodeID, MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
                    ' No longer need to check for initial reading. All calibrations and initial readings must be completed before passing to this service.

                    Select Case _NodeInfo.NodeList(NodeID).DeviceDetail
                        Case "WSTM"
                            ' WSTM has been received
                            _AlarmProcessor.CheckWSTMExceedance(nodeData, _NodeInfo, _SMSInterface, _SiteSettings)
                            Exit Select

                        Case "WFM"
                            _AlarmProcessor.CheckFreezerWTRExceedance(nodeData, _NodeInfo, _SMSInterface, _SiteSettings)
                            Exit Select

                            ' Check any new readings from any UPS node: (Received from WTR node)
                        Case "UPS"
                            ' UPS readings arrive through the multi-channel WTR list, not the
                            ' single-channel one.
                            _AlarmProcessor.CheckWTRUPS_Exceedance(nodeData, _NodeInfo, _SMSInterface, _SiteSettings)
                            Exit Select

                        Case Else
                            Exit Select
                    End Select
                Next
            End If

            nodeDataList2.Clear()

            ' Done processing nodes with new readings.
            If Not (ws Is Nothing) Then
                ' A new proxy is created on every pass and released here at the end of it.
                ws.Dispose()
                ws = Nothing
            End If

        Catch ex As Exception
            ' Catching here ends only the current pass; the timer keeps running and the next tick
            ' starts a fresh pass.
            _logData.LogException(ex, CStr(0))
        End Try


        _logData.Log("End OnTimedEvent()", MODULE_NAME, clsLog._logLevelType.LOG_TRACE)
    End Sub

End Class
