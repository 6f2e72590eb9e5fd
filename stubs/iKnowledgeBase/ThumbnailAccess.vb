' Stand-in for the host application's knowledge-base page iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=N
' (registered at that path in web.config): sends the stored file of the tblKBUploadFiles row N, kept under the
' KBUploadPath folder (see KBAPI), with its content type; 404 when there is no such row or file. It makes no
' smaller image.
Imports System.IO
Imports System.Web

Public Class ThumbnailAccess
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim FileID As Integer
        Dim Row As Dictionary(Of String, String) = Nothing
        If Integer.TryParse(context.Request.QueryString("fileid"), FileID) Then
            Row = ReadRow("SELECT FilePath, ContentType FROM tblKBUploadFiles WHERE FileID = @FileID", "@FileID", FileID)
        End If
        Dim FullPath As String = If(Row Is Nothing, "", Path.Combine(UploadFolder(), Row("FilePath")))
        If Not File.Exists(FullPath) Then
            context.Response.StatusCode = 404
            Exit Sub
        End If
        context.Response.ContentType = If(Row("ContentType") = "", "application/octet-stream", Row("ContentType"))
        context.Response.WriteFile(FullPath)
    End Sub

End Class
