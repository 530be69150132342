' modLogging: the application log, a text file per application and day.
Imports System.Globalization
Imports System.IO

Public Module modLogging

    Public Enum SeverityLvl
        DebugInfo
        ErrorLogOnly
        ErrorNotify
        ErrorNotifyUrgent
    End Enum

    ''' <summary>
    ''' Folder of the log files (AppSettings LogPath; a relative path is taken from the site's
    ''' folder). Empty: nothing is logged.
    ''' </summary>
    Public LogDir As String = ConfigurationManager.AppSettings("LogPath")

    Private ReadOnly LogLock As New Object

    ''' <summary>
    ''' Appends one line (time, severity, text) to LogDir\AppName_yyyyMMdd.log. The text file is
    ''' the only log here, so every entry goes to it whatever ForceTxt and ForceNoDB say. A log
    ''' that cannot be written is skipped quietly: logging never breaks the caller.
    ''' </summary>
    Public Sub Log(ByVal AppName As String, ByVal Data As String, Optional ByVal Sev As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceTxt As Boolean = False, Optional ByVal ForceNoDB As Boolean = False)
        If Len(LogDir) = 0 Then Return
        Try
            Dim dir As String = LogDir
            If Not Path.IsPathRooted(dir) AndAlso HttpRuntime.AppDomainAppPath IsNot Nothing Then
                dir = Path.Combine(HttpRuntime.AppDomainAppPath, dir.Replace("\"c, Path.DirectorySeparatorChar))
            End If
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & vbTab & Sev.ToString() & vbTab &
                Replace(Replace(Data, vbCr, " "), vbLf, " ") & Environment.NewLine
            SyncLock LogLock
                Directory.CreateDirectory(dir)
                File.AppendAllText(Path.Combine(dir, AppName & "_" & Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".log"), line)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

End Module
