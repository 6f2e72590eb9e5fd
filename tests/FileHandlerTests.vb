' FileHandler.ashx: sends a server file with its content type, as an attachment or inline.
Imports System.IO
Imports System.Net.Http
Imports Xunit

<Collection("Site")>
Public Class FileHandlerTests
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
    End Sub

    Private Function Fetch(action As String, file As String) As HttpResponseMessage
        Return S.Send(HttpMethod.Get, "FileHandler.ashx?Action=" & action & "&DirPath=" & Uri.EscapeDataString(file), 0)
    End Function

    <Fact>
    Public Sub DownloadAndOpenSendTheFileAsAttachmentOrInline()
        Dim file = Path.Combine(S.Temp, Site.Unique("report") & ".pdf")
        Dim bytes = Text.Encoding.ASCII.GetBytes("%PDF-1.4 test " & file)
        IO.File.WriteAllBytes(file, bytes)
        For Each kv In {({"DownloadFile", "attachment"}), ({"OpenFile", "inline"})}
            Dim r = Fetch(kv(0), file)
            Assert.Equal(bytes, r.Content.ReadAsByteArrayAsync().Result)
            Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
            Assert.Equal(kv(1) & "; filename=" & Path.GetFileName(file), String.Join(",", r.Content.Headers.GetValues("Content-Disposition")))
        Next
    End Sub

    <Fact>
    Public Sub AMissingFileSendsNothing()
        Dim r = Fetch("DownloadFile", Path.Combine(S.Temp, "missing.pdf"))
        Assert.Equal(0, r.Content.ReadAsByteArrayAsync().Result.Length)
        Assert.False(r.Content.Headers.Contains("Content-Disposition"))
    End Sub
End Class
