' Stand-in for the host application's iKnowledgeBase.KBAPI (its knowledge-base API): info nuggets and their
' files. A nugget is a tblKBInfoNuggets row (InfoID); its files are tblKBUploadFiles rows (FileID, FileName,
' FilePath relative to the KBUploadPath folder) linked through tblKBNuggetFiles. The files themselves are
' kept under the KBUploadPath appSetting folder ("~/App_Data/KB"), as <InfoID>/<FileID>/<FileName>.
Imports System.Configuration
Imports System.IO
Imports System.Web

Public Module KBAPI

    ''' <summary>The folder on disk that the KBUploadPath appSetting names, where the files are kept.</summary>
    Friend Function UploadFolder() As String
        Return ResolvePath(ConfigurationManager.AppSettings("KBUploadPath"))
    End Function

    ''' <summary>The FileID of the newest file of the nugget named FileName with one of the Extensions (split by Separator); 0 when none.</summary>
    Public Function SearchForFileInNugget(InfoID As Integer, FileName As String, Extensions As String, Optional Separator As String = ",",
                                          Optional ConnectionString As String = "") As Integer
        Dim Params As New List(Of Object) From {"@InfoID", InfoID}, Names As New List(Of String)
        For Each ext As String In Extensions.Split(Separator(0))
            Names.Add("@f" & Names.Count) : Params.AddRange({Names.Last(), FileName & "." & ext})
        Next
        Return ScalarInt("SELECT TOP 1 UF.FileID FROM tblKBNuggetFiles NF INNER JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID " &
                         "WHERE NF.InfoID = @InfoID AND UF.FileName IN (" & Join(Names.ToArray(), ", ") & ") ORDER BY UF.FileID DESC", Params.ToArray())
    End Function

    ''' <summary>Makes a new, empty info nugget and returns its InfoID.</summary>
    Public Function CreateInfoNugget(Title As String) As Integer
        Return ScalarInt("INSERT INTO tblKBInfoNuggets (Title) VALUES (@Title); SELECT SCOPE_IDENTITY();", "@Title", Title)
    End Function

    ''' <summary>
    ''' Stores a posted file in the nugget InfoID and returns the new FileID. SaveAsName set: the file is called SaveAsName
    ''' plus the posted file's extension ("Photo" gives "Photo.jpg"); else its own name. ReplacesFileID: a file of the
    ''' nugget that the new one replaces (its rows and its file go).
    ''' </summary>
    Public Function SavePostedFileToNugget(InfoID As Integer, PostedFile As HttpPostedFile, Optional SaveAsName As String = "",
                                           Optional ReplacesFileID As Integer = 0) As Integer
        Dim Folder As String = UploadFolder()
        Dim Name As String = Path.GetFileName(PostedFile.FileName)
        If SaveAsName <> "" Then Name = SaveAsName & Path.GetExtension(Name).ToLowerInvariant()
        Dim FileID As Integer = ScalarInt("INSERT INTO tblKBUploadFiles (FileName, ContentType, FileSize) VALUES (@Name, @Type, @Size); SELECT SCOPE_IDENTITY();",
                                          "@Name", Name, "@Type", PostedFile.ContentType, "@Size", PostedFile.ContentLength)
        Dim RelPath As String = InfoID & "/" & FileID & "/" & Name
        Directory.CreateDirectory(Path.Combine(Folder, InfoID.ToString(), FileID.ToString()))
        PostedFile.SaveAs(Path.Combine(Folder, RelPath))
        Dim Old As Object = Scalar("SELECT FilePath FROM tblKBUploadFiles WHERE FileID = @Old", "@Old", ReplacesFileID)
        If Old IsNot Nothing Then File.Delete(Path.Combine(Folder, Old))
        NonQuery("UPDATE tblKBUploadFiles SET FilePath = @Path WHERE FileID = @FileID; INSERT INTO tblKBNuggetFiles (InfoID, FileID) VALUES (@InfoID, @FileID); " &
                 "DELETE FROM tblKBNuggetFiles WHERE InfoID = @InfoID AND FileID = @Old; DELETE FROM tblKBUploadFiles WHERE FileID = @Old",
                 "@Path", RelPath, "@FileID", FileID, "@InfoID", InfoID, "@Old", ReplacesFileID)
        Return FileID
    End Function

End Module
