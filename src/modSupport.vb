' Shared helpers for popup pages: a fixed date format, two routines that end the current response
' with a short client script, and a logging wrapper. CloseMe and RedirectMe discard output already
' buffered and write a script that can refresh the opener window and show an alert. The script
' then closes or navigates the popup, and the response ends.
Imports System.Web
Imports iControls
Imports System.Configuration

Module modSupport

    Enum Permission
        Security = 1
        Edit
        ViewDetail
        View
    End Enum

    Private DebugLevel As Integer = 0

    Friend LogDir As String = System.Configuration.ConfigurationManager.AppSettings("LogPath")
    ''' <summary>
    ''' Built once when the module is first used; it formats dates as day, abbreviated month name
    ''' and four-digit year, separated by spaces.
    ''' </summary>
    Friend DTFI As System.Globalization.DateTimeFormatInfo = GetDTFI()

    Friend Function GetDTFI() As System.Globalization.DateTimeFormatInfo
        Dim dtfi As New System.Globalization.DateTimeFormatInfo()
        dtfi.DateSeparator = " "
        dtfi.ShortDatePattern = "d MMM yyyy"
        Return dtfi
    End Function

    Friend Sub CloseMe(Optional Message As String = "", Optional ParentSubmitData As String = "")
        Dim TempStr As String = ""
        'End XML Response
        HttpContext.Current.Response.Clear()
        If Len(ParentSubmitData) > 0 Then
            ' This runs only when the opener is still open and has an hRefresh element: its value
            ' is set to ParentSubmitData and the opener's first form is submitted. Backslashes are
            ' escaped before quotes so the added backslashes are not doubled, e.g. a'b\ becomes
            ' a\'b\\.
            TempStr = "if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value='" & _
                Replace(Replace(ParentSubmitData, "\", "\\"), "'", "\'") & _
                "'; window.opener.document.forms[0].submit();}}"
        End If
        If Len(Message) > 0 Then TempStr = IIf(Len(TempStr) > 0, TempStr & vbNewLine, "") & "alert('" & Replace(Replace(Message, "\", "\\"), "'", "\'") & "');"
        ' The close always comes last, after any refresh and alert lines.
        TempStr = IIf(Len(TempStr) > 0, TempStr & vbNewLine, "") & "self.close();"
        HttpContext.Current.Response.Write("<SCRIPT>" & TempStr & "</SCRIPT>")
        ' Ends the response so nothing else from the page is sent after the script.
        HttpContext.Current.Response.End()
    End Sub

    Friend Sub RedirectMe(URL As String, Optional Message As String = "", Optional ParentSubmitData As String = "")
        Dim TempStr As String = ""
        'End XML Response
        HttpContext.Current.Response.Clear()
        If Len(ParentSubmitData) > 0 Then
            TempStr = "if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value='" & _
                Replace(Replace(ParentSubmitData, "\", "\\"), "'", "\'") & _
                "'; window.opener.document.forms[0].submit();}}"
        End If
        If Len(Message) > 0 Then TempStr = IIf(Len(TempStr) > 0, TempStr & vbNewLine, "") & "alert('" & Replace(Replace(Message, "\", "\\"), "'", "\'") & "');"
        TempStr = IIf(Len(TempStr) > 0, TempStr & vbNewLine, "") & "document.location.href='" & URL & "';"
        HttpContext.Current.Response.Write("<SCRIPT>" & TempStr & "</SCRIPT>")
        HttpContext.Current.Response.End()
    End Sub

    Friend Sub ModuleLog(strData As String, Optional NotifySeverityLevel As SeverityLvl = SeverityLvl.ErrorNotify, Optional ForceLogToTxtFile As Boolean = False, Optional ForceDoNotLogToDB As Boolean = False)
        ' Every entry goes out under the fixed source name Genesis; the other arguments pass
        ' through unchanged.
        Log("Genesis", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub

End Module
