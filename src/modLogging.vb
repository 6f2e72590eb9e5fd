Imports System.IO
Imports System.Web.Hosting

''' <summary>
''' The plug-in's log: one line per entry (time, application name, severity, text) appended to a daily text file in
''' modSupport.LogDir (appSetting LogPath, a "~/" path). This plug-in's database has no log table, so nothing is
''' written to the database.
''' </summary>
Public Module modLogging

    Public Enum SeverityLvl
        DebugInfo = 0
        InfoOnly = 1
        ErrorNotify = 2
        ErrorNotifyUrgent = 3
    End Enum

    Public Sub Log(AppName As String, Data As String, Severity As SeverityLvl, ForceLogToTxtFile As Boolean, ForceDoNotLogToDB As Boolean)
        Try
            Dim Dir As String = If(HostingEnvironment.MapPath(LogDir), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LogDir.TrimStart("~"c, "/"c)))
            Directory.CreateDirectory(Dir)
            File.AppendAllText(Path.Combine(Dir, "VelsaVel_" & Now.ToString("yyyyMMdd") & ".log"),
                               Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & AppName & vbTab & Severity.ToString() & vbTab & Replace(Replace(Data, vbCr, ""), vbLf, " | ") & vbNewLine)
        Catch
            ' A log that cannot be written must not break the page or handler that logs.
        End Try
    End Sub

End Module
