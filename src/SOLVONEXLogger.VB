Imports FluentFTP
Imports System.IO
Imports System.Runtime.ExceptionServices

Public Class SOLVONEXLogger

    Private Const LOG_DIRECTORY As String = "log"
    Private Const LOG_FILENAME As String = "{0}_{1}.txt"
    Private Const MAX_LOG_AGE As Integer = 7

    Private logFilePath As String
    Private Shared _writeLock As New Object

    Public Sub New(ByVal logDir As String, Optional ByVal logPrefix As String = "SOLVONEXLog")
        If logDir Is Nothing Then
            logFilePath = Nothing
            Exit Sub
        End If

        'First make sure log dir exists, and while we're doing that, delete old logs
        If Not Directory.Exists(logDir) Then
            Directory.CreateDirectory(logDir)
        End If
        Dim dirInfo As New DirectoryInfo(logDir)
        For Each f As FileInfo In dirInfo.GetFiles
            If (Now - f.LastWriteTime).Days > MAX_LOG_AGE Then f.Delete()
        Next

        'Now, initialize log file path
        Dim logFilename As String = String.Format(LOG_FILENAME, logPrefix, DateTime.Now.ToString("yyyyMMdd_HHmmss"))
        logFilePath = Path.Combine(logDir, logFilename)

        Log(Me, "Logging started")
    End Sub

    Private Sub WriteLogLine(ByVal message As String)
        If logFilePath Is Nothing Then Exit Sub

        SyncLock _writeLock
            Try
                Using log As StreamWriter = File.AppendText(logFilePath)
                    log.WriteLine(message)
                End Using
            Catch ex As Exception
                'Cannot write to log...nothing we can do about it...
            End Try
        End SyncLock
    End Sub

    Public Sub Log(ByVal sender As Object, ByVal message As String)
        Dim senderName As String = ""
        If Not sender Is Nothing Then senderName = String.Format(" ({0})", sender.GetType.ToString)
        Dim logMessage As String = String.Format("{0}{1} {2}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff"), senderName, message)
        WriteLogLine(logMessage)
    End Sub

    Public Sub LogException(ByVal sender As Object, ByVal e As FirstChanceExceptionEventArgs)
        If sender Is Me Then Exit Sub
        Dim message As String = String.Format("{0} ({1}) Exception thrown:" & vbCrLf & "{2}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff"), sender.GetType.ToString, e.Exception.ToString)
        WriteLogLine(message)
    End Sub

    Public Sub LogFTPActivity(ByVal logLevel As FtpTraceLevel, ByVal message As String)

    End Sub

End Class

''' <summary>
''' The name the FYM programs use for the same logger.
''' </summary>
Public Class FYMLogger
    Inherits SOLVONEXLogger

    Public Sub New(ByVal logDir As String, Optional ByVal logPrefix As String = "FYMLog")
        MyBase.New(logDir, logPrefix)
    End Sub

End Class
