Imports System
Imports System.Web
Imports System.Web.SessionState
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Imports JsonFx.Json
Imports JsonFx.Serialization
Imports JsonFx.Reflection

''' <summary>
''' Streams one file from disk to the browser, with the Action request value choosing the mode:
''' DownloadFile sends it as an attachment and OpenFile sends it inline. Both read the target from
''' the URL-decoded DirPath value. Both refuse it unless it exists and resolves inside the folder
''' that InFileFolder checks. Both then pick a MIME type from the extension and write the file body.
''' GetJSONStr and JSONResult build a JSON envelope keyed "d".
''' </summary>
Public Class FileHandler
    Implements System.Web.IHttpHandler
    Public errMsg As String

    ''' <summary>
    ''' Params searches the query string, form, cookies and server variables, so Action may arrive
    ''' by GET or POST. Any other Action value produces an empty response.
    ''' </summary>
    Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim action As String = context.Request.Params("Action")
        If action = "DownloadFile" Then
            DownloadFile(context)
        ElseIf action = "OpenFile" Then
            OpenFile(context)
        End If
    End Sub

    Private Sub DownloadFile(context As HttpContext)
        Dim DirPath As String = NZStr(HttpUtility.UrlDecode(context.Request.Params("DirPath")), "")
        ' Existence alone would accept any path the process can read, so the folder check limits
        ' requests to the configured tree. A rejected request just returns, leaving the response
        ' empty.
        If Not File.Exists(DirPath) OrElse Not InFileFolder(DirPath) Then
            ModuleLog("DownloadFile(): File does not exists.", SeverityLvl.DebugInfo)
            Return
        End If

        Dim contentType As String = String.Empty
        Dim contentHeader As String = String.Empty
        Dim ext As String = Path.GetExtension(DirPath)
        ' Upper-casing makes the match case-insensitive, so report.Pdf maps to application/pdf. A
        ' missing or unlisted extension falls through to application/octet-stream.
        Select Case ext.ToUpper()
            Case ".DOC"
                contentType = "application/msword"
            Case ".DOCX"
                contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".XLS"
                contentType = "application/vnd.ms-excel"
            Case ".XLSX"
                contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".PPT"
                contentType = "application/vnd.ms-powerpoint"
            Case ".PPTX"
                contentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case ".PDF"
                contentType = "application/pdf"
            Case ".GIF"
                contentType = "image/gif"
            Case ".JPG", ".JPEG"
                contentType = "image/jpeg"
            Case ".PNG"
                contentType = "image/png"
            Case ".ZIP"
                contentType = "application/x-zip-compressed"
            Case ".MP4"
                contentType = "video/mp4"
            Case ".MP3"
                contentType = "audio/mpeg"
            Case ".MPG", ".MPEG"
                contentType = "video/mpeg"
            Case ".FLV"
                contentType = "video/x-flv"
            Case Else
                contentType = "application/octet-stream"
        End Select

        HttpContext.Current.Response.ContentType = contentType

        ' UrlEncode escapes characters such as spaces and quotes in the header value; for example,
        ' My Report.pdf is sent as My+Report.pdf.
        contentHeader = "attachment; filename=" + HttpUtility.UrlEncode(Path.GetFileName(DirPath))
        HttpContext.Current.Response.AddHeader("Content-Disposition", contentHeader)
        Dim sourceFile As New FileInfo(DirPath)
        ' WriteFile adds the file to the response without ending it, so the handler returns
        ' normally afterwards.
        HttpContext.Current.Response.WriteFile(sourceFile.FullName)
    End Sub

    Private Sub OpenFile(context As HttpContext)
        Dim DirPath As String = NZStr(HttpUtility.UrlDecode(context.Request.Params("DirPath")), "")
        If Not File.Exists(DirPath) OrElse Not InFileFolder(DirPath) Then
            ModuleLog("DownloadFile(): File does not exists.", SeverityLvl.DebugInfo)
            Return
        End If

        Dim contentType As String = String.Empty
        Dim contentHeader As String = String.Empty
        Dim ext As String = Path.GetExtension(DirPath)
        Select Case ext.ToUpper()
            Case ".DOC"
                contentType = "application/msword"
            Case ".DOCX"
                contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".XLS"
                contentType = "application/vnd.ms-excel"
            Case ".XLSX"
                contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".PPT"
                contentType = "application/vnd.ms-powerpoint"
            Case ".PPTX"
                contentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case ".PDF"
                contentType = "application/pdf"
            Case ".GIF"
                contentType = "image/gif"
            Case ".JPG", ".JPEG"
                contentType = "image/jpeg"
            Case ".PNG"
                contentType = "image/png"
            Case ".ZIP"
                contentType = "application/x-zip-compressed"
            Case ".MP4"
                contentType = "video/mp4"
            Case ".MP3"
                contentType = "audio/mpeg"
            Case ".MPG", ".MPEG"
                contentType = "video/mpeg"
            Case ".FLV"
                contentType = "video/x-flv"
            Case Else
                contentType = "application/octet-stream"
        End Select

        HttpContext.Current.Response.ContentType = contentType

        ' inline asks the browser to show the file itself, such as a PDF, image or video, rather
        ' than offering to save it.
        contentHeader = "inline; filename=" + HttpUtility.UrlEncode(Path.GetFileName(DirPath))
        HttpContext.Current.Response.AddHeader("Content-Disposition", contentHeader)
        Dim sourceFile As New FileInfo(DirPath)
        HttpContext.Current.Response.WriteFile(sourceFile.FullName)
        ' End flushes the output and stops the request here, so nothing is appended after the file
        ' body.
        HttpContext.Current.Response.End()
    End Sub

    ''' <summary>Whether the file lies inside the folder that the FileHandlerPath appSetting names (a "~/" path).</summary>
    Private Function InFileFolder(FilePath As String) As Boolean
        ' Both sides go through GetFullPath, which collapses .. segments. With the folder at
        ' C:\site\files, the path C:\site\files\..\web.config becomes C:\site\web.config and
        ' fails. Any trailing separator is trimmed and exactly one is appended, so a sibling such
        ' as C:\site\files2\a.pdf cannot match by prefix. The comparison ignores case.
        Dim Folder As String = Path.GetFullPath(HttpContext.Current.Server.MapPath(System.Configuration.ConfigurationManager.AppSettings("FileHandlerPath")))
        Return Path.GetFullPath(FilePath).StartsWith(Folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetJSONStr(RetVal As Integer, RetMsg As String, RetData As String) As String
        Dim writer As JsonWriter = New JsonWriter()
        Dim ret As JSONResult = New JSONResult()
        ret.RetVal = RetVal
        ret.RetMsg = RetMsg
        ret.RetData = RetData

        ' Wraps the serialized result as the only property d, giving output shaped like
        ' {"d":{...}}.
        Return "{""d"":" & writer.Write(ret) & "}"
    End Function

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler for each request, so the public errMsg
            ' field is not shared between requests.
            Return False
        End Get
    End Property

    Private Class JSONResult
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As String
    End Class
End Class
