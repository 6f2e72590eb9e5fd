' FileHandler.ashx: sends a file of its folder (FileHandlerPath) with its content type, as an attachment or inline.
Imports System.IO
Imports System.Net.Http
Imports Xunit

<Collection("Site")>
Public Class FileHandlerTests
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
    End Sub

    ''' <summary>
    ''' DirPath carries a full disk path, so it is escaped to survive the query string; 0 goes where
    ''' the JSON tests pass a person's LoginID.
    ''' </summary>
    Private Function Fetch(action As String, file As String) As HttpResponseMessage
        Return S.Send(HttpMethod.Get, "FileHandler.ashx?Action=" & action & "&DirPath=" & Uri.EscapeDataString(file), 0)
    End Function

    <Fact>
    Public Sub DownloadAndOpenSendTheFileAsAttachmentOrInline()
        Dim file = Path.Combine(S.Dir, "App_Data", "Files", Site.Unique("report") & ".pdf")
        ' The file's own unique path is part of its content, so the body compared differs from
        ' file to file.
        Dim bytes = Text.Encoding.ASCII.GetBytes("%PDF-1.4 test " & file)
        IO.File.WriteAllBytes(file, bytes)
        ' Each pair is an Action and the disposition type it must produce; the same file has to
        ' come back whole under both.
        For Each kv In {({"DownloadFile", "attachment"}), ({"OpenFile", "inline"})}
            Dim r = Fetch(kv(0), file)
            Assert.Equal(bytes, r.Content.ReadAsByteArrayAsync().Result)
            Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
            ' Joining every Content-Disposition value means a repeated header would also fail this
            ' equality.
            Assert.Equal(kv(1) & "; filename=" & Path.GetFileName(file), String.Join(",", r.Content.Headers.GetValues("Content-Disposition")))
        Next
    End Sub

    <Fact>
    Public Sub AMissingFileOrOneOutsideTheFolderSendsNothing()
        Dim outside = Path.Combine(S.Temp, "outside.pdf")
        IO.File.WriteAllText(outside, "%PDF-1.4 outside")
        ' Three cases: a missing file inside the folder, and an existing file outside it under
        ' each Action; each must give an empty body and no Content-Disposition.
        For Each kv In {({"DownloadFile", Path.Combine(S.Dir, "App_Data", "Files", "missing.pdf")}), ({"DownloadFile", outside}), ({"OpenFile", outside})}
            Dim r = Fetch(kv(0), kv(1))
            Assert.Equal(0, r.Content.ReadAsByteArrayAsync().Result.Length)
            Assert.False(r.Content.Headers.Contains("Content-Disposition"))
        Next
    End Sub
End Class
