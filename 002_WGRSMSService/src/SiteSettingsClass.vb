' Holds the site-wide configuration the service reads: site name, modem COM port, node limit, SMTP
' settings and a list of SMS and email recipients. LoadSiteSettings queries the first SiteSettings
' row and all SMSRecipients rows through the configured connection string, then sets ReadDB so
' later calls skip the database. The COM port is not taken from the database there; it is found by
' scanning Plug and Play devices for the modem's AT command port each time LoadSiteSettings runs.
' The properties only return what the last load stored, so they are empty or zero until
' LoadSiteSettings has been called.
Imports System.Data.SqlClient
Imports System.Management
Imports TextLogger

Public Class SiteSettingsClass
    ''' <summary>
    ''' Read once at construction from the application settings.
    ''' </summary>
    Dim ConnectionString As String = My.Settings.ConnectionString
    Private SiteNameRead As String
    Private ComPortRead As String
    Private MaxNodesRead As String
    Private NumSMSRecipientsRead As Integer
    ''' <summary>
    ''' Fixed 101 slots (0 to 100) for recipient phone numbers; entries at NumSMSRecipients and
    ''' above stay Nothing.
    ''' </summary>
    Private PhonenumRead() As String = New String(100) {}
    ''' <summary>
    ''' Parallel to PhonenumRead: the same index gives the same SMSRecipients row.
    ''' </summary>
    Private EmailRead() As String = New String(100) {}
    Private SMTPServerRead As String
    Private SMTPUserIDRead As String
    Private SMTPUserPwdRead As String
    Private SMTPDomainRead As String
    Private SMTPPortRead As Integer
    Private Const MODULE_NAME As String = "SiteSettingsClass"

    'indicates that site settings have been read from db 
    Public ReadDB As Boolean = False

    ''' <summary>
    ''' Refreshes the COM port on every call, then loads the database values once. A failure in
    ''' either query is logged and leaves ReadDB False, so the next call tries again; values
    ''' assigned before the failure are kept.
    ''' </summary>
    Public Sub LoadSiteSettings()
        _logData.Log("Enter LoadSiteSettings()", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)

        Try

            ' Done before the ReadDB check so a modem on another port is picked up on each call.
            ComPortRead = GetCOMPort()          'get the com port

            _logData.Log("AT COMPORT=" & ComPortRead, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
            If ReadDB Then
                Exit Sub
            End If

            ' Column 1 (ComPort) is selected but not assigned here, so the WMI-detected port
            ' stands.
            Dim sSql = "SELECT SiteName, ComPort, MaxNodes,SMTPServer,SMTPUserID,SMTPUserPwd,SMTPDomain,SMTPPort FROM SiteSettings"

            Using con = New SqlConnection(ConnectionString)
                con.Open()
                Dim cmd = New SqlCommand(sSql, con)
                Dim rdr As SqlDataReader = cmd.ExecuteReader()
                ' Only the first row is used. With an empty table, reading Item throws
                ' InvalidOperationException, which the general Catch logs, leaving ReadDB False.
                rdr.Read()
                ' An empty site name falls back to a fixed default title.
                If rdr.Item(0) = "" Then
                    SiteNameRead = "TALVITRA Web Application"
                Else
                    SiteNameRead = rdr.Item(0)
                End If
                MaxNodesRead = rdr.Item(2)
                If rdr.Item(3) Is DBNull.Value Then
                    SMTPServerRead = ""
                Else
                    SMTPServerRead = rdr.Item(3)
                End If
                If rdr.Item(4) Is DBNull.Value Then
                    SMTPUserIDRead = ""
                Else
                    SMTPUserIDRead = rdr.Item(4)
                End If
                If rdr.Item(5) Is DBNull.Value Then
                    SMTPUserPwdRead = ""
                Else
                    SMTPUserPwdRead = rdr.Item(5)
                End If
                If rdr.Item(6) Is DBNull.Value Then
                    SMTPDomainRead = ""
                Else
                    SMTPDomainRead = rdr.Item(6)
                End If
                If rdr.Item(7) Is DBNull.Value Then
                    ' A null port column defaults to 25.
                    SMTPPortRead = 25
                Else
                    SMTPPortRead = rdr.Item(7)
                End If

                ' Must close before the second command: a SqlConnection without multiple active
                ' result sets allows only one open reader at a time.
                rdr.Close()

                sSql = "SELECT Phonenum,Email FROM SMSRecipients"

                Dim cmd1 = New SqlCommand(sSql, con)
                Dim rdr1 As SqlDataReader = cmd1.ExecuteReader()
                Dim SMSCount As Integer
                SMSCount = 0

                ' Rows fill both arrays from index 0 in reader order; null columns become empty
                ' strings, so the two arrays stay aligned.
                While rdr1.Read()
                    If rdr1.Item(0) Is DBNull.Value Then
                        PhonenumRead(SMSCount) = ""
                    Else
                        PhonenumRead(SMSCount) = rdr1.Item(0)
                    End If
                    If rdr1.Item(1) Is DBNull.Value Then
                        EmailRead(SMSCount) = ""
                    Else
                        EmailRead(SMSCount) = rdr1.Item(1)
                    End If
                    SMSCount = SMSCount + 1
                End While


                ' The valid recipient index range is 0 to this count minus 1.
                NumSMSRecipientsRead = SMSCount
                ' Set last, only after both queries succeed; while False, every LoadSiteSettings
                ' call retries the database.
                ReadDB = True
                con.Close()
            End Using
        Catch ex As SqlException
            _logData.Log(ex.Message, MODULE_NAME, clsLog._logLevelType.LogLevelError)
        Catch ex As Exception
            _logData.Log(ex.Message, MODULE_NAME, clsLog._logLevelType.LogLevelError)
        End Try
        _logData.Log("exit LoadSiteSettings()", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
    End Sub

    ''' <summary>
    ''' Default property: settings(i) returns the same phone number as SMSRecipients(i).
    ''' </summary>
    Default Public ReadOnly Property PhoneNum(ByVal index As Integer) As String
        Get
            Return Me.PhonenumRead(index)
        End Get
    End Property

    ''' <summary>
    ''' Email from the same recipient row as PhoneNum(index).
    ''' </summary>
    Public ReadOnly Property Email(ByVal index As Integer) As String
        Get
            Return Me.EmailRead(index)
        End Get
    End Property

    Public ReadOnly Property NumSMSRecipients() As Integer
        Get
            Return Me.NumSMSRecipientsRead
        End Get
    End Property

    ''' <summary>
    ''' Phone number of recipient index (0 to NumSMSRecipients - 1).
    ''' </summary>
    Public ReadOnly Property SMSRecipients(ByVal index As Integer) As String
        Get
            Return Me.PhonenumRead(index)
        End Get
    End Property

    ''' <summary>
    ''' Same load as LoadSiteSettings but closing the connection explicitly, including in both Catch
    ''' blocks; it assigns the ComPort column, later replaces it with COM7, and does not set ReadDB.
    ''' </summary>
    Private Sub Initialize()

        _logData.Log("Enter Initialize()", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)

        Dim con As SqlConnection = Nothing
        Try

            ComPortRead = GetCOMPort()
            
            _logData.Log("AT COMPORT=" & ComPortRead, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
            If ReadDB Then
                Exit Sub
            End If

            Dim sSql = "SELECT SiteName, ComPort, MaxNodes,SMTPServer,SMTPUserID,SMTPUserPwd,SMTPDomain,SMTPPort FROM SiteSettings"
            con = New SqlConnection(ConnectionString)

            con.Open()
            Dim cmd = New SqlCommand(sSql, con)
            Dim rdr As SqlDataReader = cmd.ExecuteReader()
            rdr.Read()
            If rdr.Item(0) = "" Then
                SiteNameRead = "TALVITRA Web Application"
            Else
                SiteNameRead = rdr.Item(0)
            End If
            ComPortRead = rdr.Item(1)
            MaxNodesRead = rdr.Item(2)
            If rdr.Item(3) Is DBNull.Value Then
                SMTPServerRead = ""
            Else
                SMTPServerRead = rdr.Item(3)
            End If
            If rdr.Item(4) Is DBNull.Value Then
                SMTPUserIDRead = ""
            Else
                SMTPUserIDRead = rdr.Item(4)
            End If
            If rdr.Item(5) Is DBNull.Value Then
                SMTPUserPwdRead = ""
            Else
                SMTPUserPwdRead = rdr.Item(5)
            End If
            If rdr.Item(6) Is DBNull.Value Then
                SMTPDomainRead = ""
            Else
                SMTPDomainRead = rdr.Item(6)
            End If
            If rdr.Item(7) Is DBNull.Value Then
                SMTPPortRead = 25
            Else
                SMTPPortRead = rdr.Item(7)
            End If

            ' Closed before the second reader opens on the same connection.
            rdr.Close()

            ' Overrides both the WMI result and the database column; the port is COM7 after a
            ' successful run.
            ComPortRead = "COM7"
            _logData.Log("AT COMPORT=" & ComPortRead, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)

            sSql = ""

            sSql = "SELECT Phonenum,Email FROM SMSRecipients"

            Dim cmd1 = New SqlCommand(sSql, con)
            Dim rdr1 As SqlDataReader = cmd1.ExecuteReader()
            Dim SMSCount As Integer
            SMSCount = 0

            While rdr1.Read()
                If rdr1.Item(0) Is DBNull.Value Then
                    PhonenumRead(SMSCount) = ""
                Else
                    PhonenumRead(SMSCount) = rdr1.Item(0)
                End If
                If rdr1.Item(1) Is DBNull.Value Then
                    EmailRead(SMSCount) = ""
                Else
                    EmailRead(SMSCount) = rdr1.Item(1)
                End If
                SMSCount = SMSCount + 1
            End While


            NumSMSRecipientsRead = SMSCount
            con.Close()
        Catch ex As SqlException
            If con IsNot Nothing Then con.Close()
            _logData.Log(ex.Message, MODULE_NAME, clsLog._logLevelType.LogLevelError)
        Catch ex As Exception
            If con IsNot Nothing Then con.Close()
            _logData.Log(ex.Message, MODULE_NAME, clsLog._logLevelType.LogLevelError)
        End Try
        _logData.Log("exit Initialize()", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
    End Sub
    ''' <summary>
    ''' Searches WMI Win32_PnPEntity for the first device whose Name contains "AT Command Port" and
    ''' returns the port inside its "(COMn)" suffix. Falls back to COM7 when no device matches, the
    ''' extracted text is empty, or the WMI query fails.
    ''' </summary>
    Public Function GetCOMPort() As String
        Try
            Using searcher As New System.Management.ManagementObjectSearcher("Select * from Win32_PnPEntity")
            Using collection As ManagementObjectCollection = searcher.Get()

            For Each ob As ManagementObject In collection
                If Not ob("Name") Is Nothing Then
                    If CStr(ob("Name")).Contains("AT Command Port") Then
                        ' For "Modem AT Command Port (COM5)" (28 chars), InStr gives 23, the
                        ' 1-based position of "(", so Right takes the last 5 chars, "COM5)", and
                        ' splitting on ")" leaves COM5.
                        Dim index As Integer = InStr(ob("Name"), "(COM")
                        Dim list() As String = Right(ob("Name"), CStr(ob("Name")).Length - index).Split(")")
                        If list(0) = "" Then
                            Return "COM7"
                        Else
                            Return list(0)
                        End If
                    End If
                End If
            Next
            End Using
            End Using
        Catch ex As Exception
            _logData.Log(ex.Message, MODULE_NAME, clsLog._logLevelType.LogLevelError)
        End Try
        ' Reached when no device name matched or the query threw.
        Return "COM7"

    End Function

    Public ReadOnly Property SiteName() As String
        Get
            Return Me.SiteNameRead
        End Get
    End Property
    ''' <summary>
    ''' Whatever the last LoadSiteSettings call detected; Nothing before the first call.
    ''' </summary>
    Public ReadOnly Property ComPort() As String
        Get
            Return Me.ComPortRead
        End Get
    End Property
    ''' <summary>
    ''' Returned as read from the database column, as a string.
    ''' </summary>
    Public ReadOnly Property MaxNodes() As String
        Get
            Return Me.MaxNodesRead
        End Get
    End Property
    Public ReadOnly Property SMTPServer() As String
        Get
            Return Me.SMTPServerRead
        End Get
    End Property
    ''' <summary>
    ''' Stored as Integer but returned as String through implicit conversion; callers convert it
    ''' back.
    ''' </summary>
    Public ReadOnly Property SMTPPort() As String
        Get
            Return Me.SMTPPortRead
        End Get
    End Property
    Public ReadOnly Property SMTPUserID() As String
        Get
            Return Me.SMTPUserIDRead
        End Get
    End Property
    Public ReadOnly Property SMTPUserPwd() As String
        Get
            Return Me.SMTPUserPwdRead
        End Get
    End Property
    Public ReadOnly Property SMTPDomain() As String
        Get
            Return Me.SMTPDomainRead
        End Get
    End Property
End Class
