Imports System.IO
Imports System.Diagnostics

Namespace Global.TextLogger

    ''' <summary>
    ''' The service's text log: one line per entry (time, level, module, text) appended to the file
    ''' given to Init. Before Init, entries go to the console. When the file grows past the size given
    ''' to Init it is moved to "&lt;file&gt;.old" and a new one is started.
    ''' </summary>
    Public Class clsLog

        Public Enum _logLevelType
            LOG_ERROR
            LogLevelError
            [ERROR]
            criticalerror
            INFO
            LogLevelInfo
            LOG_TRACE
            LOG_DIAG
            flow
            statedetail
            DEBUG
            LOG_DEBUG
            LogLevelDebug
        End Enum

        Private _moduleName As String = ""
        Private _filePath As String = ""
        Private _maxSize As Long = 0
        Private ReadOnly _lock As New Object

        Public Sub Init(ByVal moduleName As String, ByVal filePath As String, ByVal maxSize As Long)
            SyncLock _lock
                _moduleName = moduleName
                _filePath = filePath
                _maxSize = maxSize
            End SyncLock
        End Sub

        Public Sub Log(ByVal text As String, ByVal moduleName As String, ByVal level As _logLevelType)
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & level.ToString() & vbTab & moduleName & vbTab & text
            SyncLock _lock
                If _filePath = "" Then
                    Console.WriteLine(line)
                    Return
                End If
                Try
                    If _maxSize > 0 AndAlso File.Exists(_filePath) AndAlso New FileInfo(_filePath).Length > _maxSize Then
                        File.Delete(_filePath & ".old")
                        File.Move(_filePath, _filePath & ".old")
                    End If
                    File.AppendAllText(_filePath, line & Environment.NewLine)
                Catch ex As IOException
                    Console.WriteLine(line)
                Catch ex As UnauthorizedAccessException
                    Console.WriteLine(line)
                End Try
            End SyncLock
        End Sub

        Public Sub LogException(ByVal ex As Exception, ByVal errorCode As String)
            Log("Exception " & errorCode & ": " & ex.ToString(), _moduleName, _logLevelType.LOG_ERROR)
        End Sub

        ''' <summary>
        ''' Writes the text to the system event log under the module name given to Init, and to the
        ''' text log.
        ''' </summary>
        Public Sub WriteToEventLog(ByVal text As String, ByVal entryType As EventLogEntryType)
            Log(entryType.ToString() & ": " & text, _moduleName, _logLevelType.LOG_ERROR)
            Try
                EventLog.WriteEntry(If(_moduleName = "", "TextLogger", _moduleName), text, entryType)
            Catch ex As Exception
                Log("Event log not written: " & ex.Message, _moduleName, _logLevelType.LOG_ERROR)
            End Try
        End Sub
    End Class

End Namespace
