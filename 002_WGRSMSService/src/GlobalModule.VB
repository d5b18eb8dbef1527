Option Explicit On 
Imports TextLogger
Imports System.Net
Imports System.ServiceProcess
Imports System.Diagnostics
Imports Microsoft.Win32


Module GlobalModule
    'globals
    Public SMS_POLL_TIME As Long = 5000
    Public _logData As New clsLog()
    Public SMSCode As String = "CYWGR"
    Public BatteryVoltageTripLimit As Integer = 100
    Public SiteID As Integer
    Public ProxyObject As IWebProxy


    Const MODULE_NAME As String = "GlobalModule"

    Public Sub ReconnectNetwork()
        _logData.Log("Start ReconnectNetwork()", MODULE_NAME, clsLog._logLevelType.INFO)
        Dim p As New Process()
        Dim ResourcePath As String = String.Format("C:\Program Files\Contoso Devices")
        p.StartInfo.WorkingDirectory = ResourcePath
        p.StartInfo.FileName = "Restart3GWatcher.bat"
        p.StartInfo.CreateNoWindow = False
        p.Start()
        p.WaitForExit()
        _logData.Log("End ReconnectNetwork()", MODULE_NAME, clsLog._logLevelType.INFO)
    End Sub
    Public Function IsNetworkReady() As Boolean
        Dim ProxyString As String
        ProxyString = GetProxyString()  'get from registry
        If ProxyString <> "" Then
            If ProxyObject IsNot Nothing Then
                ProxyObject = Nothing
            End If
            ProxyObject = New WebProxy(ProxyString, True)
            _logData.Log("ProxyString=" & ProxyString, MODULE_NAME, clsLog._logLevelType.DEBUG)
        End If
        If My.Computer.Network.IsAvailable Then
            IsNetworkReady = True
            _logData.Log("Network connection is OK", MODULE_NAME, clsLog._logLevelType.INFO)
        Else
            _logData.Log("Network connection is BAD. Try to Recconnect.", MODULE_NAME, clsLog._logLevelType.INFO)
            ReconnectNetwork()
            IsNetworkReady = My.Computer.Network.IsAvailable
        End If
    End Function
    Public Function GetProxyString() As String
        Dim ProxyString As String = ""

        Dim rkApp As Microsoft.Win32.RegistryKey

        rkApp = Registry.LocalMachine.OpenSubKey("Software\Contoso", False)

        If rkApp.GetValue("ProxyString") <> "" Then
            ProxyString = CStr(rkApp.GetValue("ProxyString"))
        Else
            ProxyString = ""
        End If
        rkApp.Close()

        Return ProxyString
    End Function
End Module
