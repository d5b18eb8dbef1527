' Moves alert traffic between the service and its outside channels: a serial GSM modem driven with
' AT text-mode commands, a web service that supplies queued SMS commands, and SMTP mail. ParseSMS
' and Parse_WEBSMS both return a padded SMSMessage array and report the count through MsgCount, so
' callers must read only the first MsgCount entries. Each serial method opens and closes its own
' port on SiteSettings.ComPort at 2400 baud, 8N1, so no port handle is shared between calls.
' SetTALVITRAWebService must run before Parse_WEBSMS, which reads the stored service. Errors are
' logged and swallowed, not rethrown.
Option Strict Off
Option Explicit On
Imports System.IO.Ports
Imports System.Threading.Thread
Imports System.Net.Mail
Imports WGRSMSService.TALVITRAWebService
Imports System.Net
Imports TextLogger

Public Class SMSInterfaceClass

    ''' <summary>
    ''' Each command ends in vbCr, which terminates an AT command; SerialPort.WriteLine also appends
    ''' its NewLine string after it.
    ''' </summary>
    Const SMS_Set_Text_Mode As String = "AT+CMGF=1" & vbCr
    ''' <summary>
    ''' Prefix only: Write_SMS appends the quoted destination number and a carriage return before
    ''' the modem accepts message text.
    ''' </summary>
    Const SMS_Send_Msg As String = "AT+CMGS="      'incomplete for sending sms
    ''' <summary>
    ''' New-message indication setting, sent before listing messages in ParseSMS.
    ''' </summary>
    Const SMS_Notification_Mode As String = "AT+CNMI=2,0" & vbCr
    ''' <summary>
    ''' Selects phone memory ("ME") for the read, write and receive storage areas, so listing and
    ''' deleting act on the same store.
    ''' </summary>
    Const SMS_Memory_Location As String = "AT+CPMS=""ME"",""ME"",""ME""" & vbCr
    Const SMS_List_Msgs As String = "AT+CMGL" & vbCr
    ''' <summary>
    ''' Index 1 with delete flag 1, which in the standard AT command set removes all read messages
    ''' from storage; ParseSMS sends it after each listing.
    ''' </summary>
    Const SMS_del_msg As String = "AT+CMGD=1,1" & vbCr
    Const MODULE_NAME As String = "SMSInterfaceClass"

    ''' <summary>
    ''' Set only through SetTALVITRAWebService; until then it is Nothing, and Parse_WEBSMS throws
    ''' inside its Try and returns zero messages.
    ''' </summary>
    Private TALVITRA_WS As TALVITRAWebService.Service

    ''' <summary>
    ''' Disposes any previously held service before storing the new one. With Option Strict Off the
    ''' Object argument is converted at run time, so passing anything other than a
    ''' TALVITRAWebService.Service raises InvalidCastException here.
    ''' </summary>
    Public Sub SetTALVITRAWebService(ByRef ws As Object)
        If TALVITRA_WS IsNot Nothing Then
            TALVITRA_WS.Dispose()
            TALVITRA_WS = Nothing
        End If
        TALVITRA_WS = ws
    End Sub

    ''' <summary>
    ''' One parsed message. ParseSMS fills all six fields from a +CMGL header line and the line
    ''' after it; Parse_WEBSMS fills only Phonenum, Timestamp and Payload, leaving the rest Nothing.
    ''' </summary>
    Public Structure SMSMessage
        Dim Header As String
        Dim Status As String
        Dim Phonenum As String
        Dim Misc As String
        Dim Timestamp As String
        Dim Payload As String
    End Structure

    ''' <summary>
    ''' Lists stored modem messages and returns them with MsgCount set to how many were parsed. The
    ''' read loop has no exit condition: it ends when ReadLine throws, normally a TimeoutException
    ''' after 250 ms without a line, and the Catch then sends the delete command, so each call
    ''' clears the messages it has just listed.
    ''' </summary>
    Public Function ParseSMS(ByRef MsgCount As Integer, ByRef SiteSettings As SiteSettingsClass) As SMSMessage()


        'this function will parse all the SMS in the phone memory. Please remember to delete the sms
        'to free up space and avoid overflow
        _logData.Log("Enter ParseSMS();", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)

        ' Starts with 101 slots (0 to 100); unused trailing slots are default structures.
        Dim arr(100) As SMSMessage
        Dim SMSCnt As Integer

        Using sp As SerialPort = My.Computer.Ports.OpenSerialPort(SiteSettings.ComPort, 2400, Parity.None, 8, StopBits.One)
            Dim dataobj As String
            SMSCnt = 0
            Try
                sp.WriteLine(SMS_Set_Text_Mode)
                sp.WriteLine(SMS_Notification_Mode)
                sp.WriteLine(SMS_Memory_Location)
                sp.WriteLine(SMS_List_Msgs)
                ' Set after the commands are written; 250 ms with no complete line is what ends
                ' the loop below.
                sp.ReadTimeout = 250
                Do
                    dataobj = sp.ReadLine()
                    ' Only +CMGL header lines start a message; echoed commands, OK and blank lines
                    ' are skipped.
                    If Left(dataobj, 6) = "+CMGL:" Then
                        'found a sms message, parse it
                        Dim arry() As String = Split(dataobj, ",")
                        ' Needs at least five comma fields, with number and timestamp fields long
                        ' enough to strip both quotes; shorter headers are ignored and their text
                        ' line is then read as an ordinary line.
                        If arry.Length >= 5 AndAlso Len(arry(2)) >= 2 AndAlso Len(arry(4)) >= 2 Then
                            If SMSCnt > UBound(arr) Then
                                ' Doubles capacity when full: writing entry 101 while UBound is
                                ' 100 grows the array to 0..202.
                                ReDim Preserve arr(SMSCnt * 2)
                            End If
                            With arr(SMSCnt)
                                .Header = arry(0)
                                .Status = arry(1)
                                ' Drops the surrounding quotes, so a field "+1234" yields +1234.
                                .Phonenum = Mid(arry(2), 2, Len(arry(2)) - 2)
                                .Misc = arry(3)
                                Dim ts As String = arry(4)
                                ' The modem timestamp contains a comma, so Split cuts it in two:
                                ' arry(4) = "D and arry(5) = T" are rejoined to "D,T" before the
                                ' quotes are stripped, giving D,T.
                                If Right(ts, 1) <> Chr(34) AndAlso arry.Length >= 6 Then ts = ts & "," & arry(5)
                                .Timestamp = Mid(ts, 2, Len(ts) - 2)
                                ' In text mode the message body follows its header on the next
                                ' line.
                                .Payload = sp.ReadLine()
                                SMSCnt = SMSCnt + 1
                            End With
                        End If
                    End If
                Loop
            Catch ex As Exception
                ' Reached on every call, since the read timeout is the loop's normal way out; any
                ' other error also lands here and still sends the delete.
                _logData.Log(SMS_del_msg, MODULE_NAME, clsLog._logLevelType.LogLevelError)
                sp.WriteLine(SMS_del_msg)
                Exit Try
            End Try
        End Using
        ' MsgCount counts filled slots; the array's upper bound is capacity, not count.
        MsgCount = SMSCnt
        _logData.Log("Exit ParseSMS();", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
        Return arr
    End Function

    '**************************************************************************************
    'Purpose: Writes SMS message in XDS Modem format
    'Entry:   Msg - Output string sent to device
    '         SiteSettings - Settings read from DB along with log level
    'Exit:    None
    '**************************************************************************************
    Public Sub Write_SMS(ByVal Msg As String, ByVal destination_phonenum As String, ByVal SiteSettings As SiteSettingsClass)
        _logData.Log("Enter Write_SMS() for " & destination_phonenum, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
        Try
            ' Port opened per call and closed by Using before the pause below.
            Using sp As SerialPort = My.Computer.Ports.OpenSerialPort(SiteSettings.ComPort, 2400, Parity.None, 8, StopBits.One)
                sp.WriteLine(SMS_Set_Text_Mode)
                ' Simple send
                sp.WriteLine(SMS_Send_Msg & Chr(34) & destination_phonenum & Chr(34) & vbCr)
                ' Ctrl-Z (character 26) ends the text and tells the modem to send it.
                sp.WriteLine(Msg & vbCr & Chr(26)) '26 is equivalent to ctrl-z which transmits
                _logData.Log((Msg), MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
            End Using
            ' Waits 1.5 s after the port closes, so consecutive sends are spaced at least that far
            ' apart.
            System.Threading.Thread.Sleep(1500)
        Catch ex As Exception
            _logData.Log("Error in Write_SMS", MODULE_NAME, clsLog._logLevelType.LogLevelError)
        End Try
        _logData.Log("Exit Write_SMS()", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
    End Sub

    'Returns an array of websms
    'parses the sms command string from web service 
    Public Function Parse_WEBSMS(ByRef MsgCount As Integer, ByRef SiteSettings As SiteSettingsClass) As SMSMessage()
        _logData.Log("Enter ParseWEBSMS();", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)

        Dim arr(100) As SMSMessage
        Dim SMSCnt As Integer
        Static call_num As Integer = 0
        Dim smscmd As String
        SMSCnt = 0
        'Parses the SMS command into SMS structure: to be sent to state machine
        Try
            smscmd = TALVITRA_WS.GetSMSCommand(SiteID, "")
            _logData.Log("SMS command issued from web service = " & smscmd, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
            If smscmd <> "" Then
                Dim cmd() As String = smscmd.Split(";")
                Dim CmdCnt As Integer = 0
                ' Provisional; replaced by the real entry count at the end.
                MsgCount = cmd.Length

                For CmdCnt = 0 To cmd.Length - 1
                    Dim tmp() As String = cmd(CmdCnt).Split("?")
                    ' Fewer than three '?' parts ends parsing of all remaining records, not just
                    ' this one.
                    If tmp.Length <= 2 Then
                        Exit For
                    End If


                    Dim fields() As String = tmp(2).Split(",")
                    ' A record containing "??" adds an entry with a fixed payload for the same
                    ' number, ahead of its normal entry if one follows.
                    If cmd(CmdCnt).Contains("??") Then
                        If SMSCnt > UBound(arr) Then
                            ReDim Preserve arr(SMSCnt * 2)
                        End If
                        With arr(SMSCnt)
                            .Phonenum = Trim(fields(0))
                            .Timestamp = CStr(Now)
                            .Payload = "[?][?]?"
                        End With
                        SMSCnt = SMSCnt + 1
                    End If

                    ' With "??" the second part is empty: "a??123,ON" splits to "a", "" and
                    ' "123,ON", so that record yields only the fixed-payload entry and stops the
                    ' loop.
                    If tmp(1) = "" Then
                        Exit For
                    End If
                    ' A third part without a comma ends parsing, since fields(1) would not exist.
                    If fields.Length < 2 Then
                        Exit For
                    End If
                    If SMSCnt > UBound(arr) Then
                        ReDim Preserve arr(SMSCnt * 2)
                    End If
                    With arr(SMSCnt)
                        .Phonenum = Trim(fields(0))
                        .Timestamp = CStr(Now)
                        ' Rebuilds the command as ?part?value, dropping the number.
                        .Payload = "?" & tmp(1) & "?" & fields(1)
                    End With
                    SMSCnt = SMSCnt + 1
                Next

            End If

        Catch ex As Exception
            ' Any failure, including a web service fault, keeps the entries parsed so far and
            ' their count.
            _logData.LogException(ex, 0)
        End Try

        MsgCount = SMSCnt
        _logData.Log("Exit ParseWEBSMS();", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
        Return arr

    End Function

    ''' <summary>
    ''' Sends Msg through a fixed external SMTP host on port 587 with SSL and fixed credentials,
    ''' ignoring the SMTP values in SiteSettings; the subject is the site name. Failures are logged
    ''' only.
    ''' </summary>
    Public Sub Write_WEB_EMAIL(ByVal Msg As String, ByVal Destination_Email As String, ByRef SiteSettings As SiteSettingsClass)
        _logData.Log("Enter Write_WEB_EMAIL() for " & Destination_Email, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
        Try

            Using SMTPString As New SmtpClient("smtp.gmail.com")
            Using message As New MailMessage

            message.From = New MailAddress("info@contoso.example", "Contoso Alerts")
            message.To.Add(Destination_Email)
            message.Subject = SiteSettings.SiteName

            message.Body = Msg


            SMTPString.Port = 587
            SMTPString.UseDefaultCredentials = False
            SMTPString.DeliveryMethod = SmtpDeliveryMethod.Network
            SMTPString.Credentials = New NetworkCredential("notifications@contoso.example", "<SMTP_PASSWORD>")
            SMTPString.EnableSsl = True
            SMTPString.Send(message)
            End Using
            End Using

            _logData.Log("Sent web email successfully!", "", clsLog._logLevelType.LogLevelInfo)
        Catch ex As Exception
            _logData.Log("Error:" & ex.Message, MODULE_NAME, clsLog._logLevelType.LogLevelError)
        End Try
        _logData.Log("Exit Write_WEB_EMAIL()", MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
    End Sub


    ''' <summary>
    ''' Sends Msg through the server and port from SiteSettings. Credentials are set only when user
    ''' ID, password and domain are all non-empty; otherwise the client's default credential
    ''' settings apply. Failures, including an invalid address, are logged only.
    ''' </summary>
    Public Sub Write_SMTPEmail(ByVal msg As String, ByVal Email As String, ByRef SiteSettings As SiteSettingsClass)
        _logData.Log("Enter Write_SMTPEmail() for " & Email, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
        Try
            Dim smtpClient As SmtpClient
            ' Specify the message content.
            Dim from As New MailAddress("support@contoso.example", "Contoso Alerts")
            Dim dest As New MailAddress(Email)
            Dim mailMessage As New MailMessage(from, dest)
            mailMessage.Body = msg
            mailMessage.Subject = SiteSettings.SiteName

            ' SMTPPort is exposed as a String and converted to Integer here at run time.
            smtpClient = New SmtpClient(SiteSettings.SMTPServer, SiteSettings.SMTPPort)
            ' And evaluates all three comparisons; all must hold for credentials to be set.
            If SiteSettings.SMTPUserID <> "" And SiteSettings.SMTPUserPwd <> "" And SiteSettings.SMTPDomain <> "" Then
                Dim basicAuthenticationInfo As _
                      New NetworkCredential(SiteSettings.SMTPUserID, SiteSettings.SMTPUserPwd, SiteSettings.SMTPDomain)
                smtpClient.UseDefaultCredentials = False
                smtpClient.Credentials = basicAuthenticationInfo
            End If
            ' Other valid port values include 25 and 465

            smtpClient.Send(mailMessage)
        Catch ex As Exception
            _logData.Log("Error:" & ex.Message, MODULE_NAME, clsLog._logLevelType.LogLevelError)
        End Try
        _logData.Log("Exit Write_SMTPEmail() for " & Email, MODULE_NAME, clsLog._logLevelType.LogLevelDebug)
    End Sub

End Class
