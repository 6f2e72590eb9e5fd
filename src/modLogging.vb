Imports System.IO
Imports System.Web.Hosting

''' <summary>
''' The plug-in's log: one line per entry (time, application name, severity, text) appended to a daily text
''' file in modSupport.LogDir (appSetting LogPath). This plug-in's database has no log table, so nothing is
''' written to the database whatever ForceDoNotLogToDB says.
''' </summary>
Public Module modLogging

    Public Enum SeverityLvl
        DebugInfo = 0
        InfoOnly = 1
        ErrorNotify = 2
        ErrorNotifyUrgent = 3
    End Enum

    Private ReadOnly LogLock As New Object()

    ''' <summary>
    ''' Appends the entry to LogDir\VelsaVel_yyyyMMdd.log. Line breaks in Data are written as " | " so the entry
    ''' stays on one line. Logging never raises an error to the caller.
    ''' </summary>
    Public Sub Log(ByVal AppName As String, ByVal Data As String, Optional ByVal Severity As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        Try
            Dim dir As String = GetLogFolder()
            Dim oneLine As String = If(Data, "").Replace(vbCrLf, " | ").Replace(vbCr, " | ").Replace(vbLf, " | ")
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & vbTab & _
                If(AppName, "") & vbTab & Severity.ToString() & vbTab & oneLine
            SyncLock LogLock
                Directory.CreateDirectory(dir)
                File.AppendAllText(Path.Combine(dir, "VelsaVel_" & Now.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & ".log"), _
                                   line & Environment.NewLine, System.Text.Encoding.UTF8)
            End SyncLock
        Catch
            ' A log that cannot be written must not break the page or handler that logs.
        End Try
    End Sub

    ''' <summary>
    ''' LogDir as a folder on disk: "~/" paths through the ASP.NET host when running in it, else against the
    ''' application's base folder; relative paths against the base folder; none set: App_Data\Logs.
    ''' </summary>
    Private Function GetLogFolder() As String
        Dim dir As String = modSupport.LogDir
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        If String.IsNullOrEmpty(dir) Then dir = "~/App_Data/Logs"
        If dir.StartsWith("~") Then
            If HostingEnvironment.IsHosted Then
                Dim mapped As String = HostingEnvironment.MapPath(dir)
                If Not String.IsNullOrEmpty(mapped) Then Return mapped
            End If
            dir = dir.TrimStart("~"c).TrimStart("/"c, "\"c).Replace("/"c, Path.DirectorySeparatorChar)
            Return Path.Combine(baseDir, dir)
        End If
        If Not Path.IsPathRooted(dir) Then Return Path.Combine(baseDir, dir)
        Return dir
    End Function

End Module
