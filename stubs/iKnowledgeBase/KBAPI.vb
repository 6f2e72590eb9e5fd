' Stand-in for the host application's iKnowledgeBase.KBAPI (its knowledge-base API): info nuggets and their
' files. A nugget is a tblKBInfoNuggets row (InfoID); its files are tblKBUploadFiles rows (FileID, FileName,
' FilePath relative to the KBUploadPath folder) linked through tblKBNuggetFiles. The files themselves are
' kept under the KBUploadPath appSetting folder ("~/App_Data/KB"), as <InfoID>/<FileID>/<FileName>.
' Connections: the "VelsaVel" connection string through DbProviderFactories; values go in as parameters.
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Web
Imports System.Web.Hosting

Public Module KBAPI

    ''' <summary>
    ''' The FileID of the file named FileName with one of the Extensions (a list split by Separator, e.g.
    ''' "gif,jpg,jpeg,png,bmp") in the nugget InfoID, the newest when there are several; 0 when none.
    ''' Names compare ignoring case. ConnectionString: empty for the "VelsaVel" connection string.
    ''' </summary>
    Public Function SearchForFileInNugget(ByVal InfoID As Integer, ByVal FileName As String, ByVal Extensions As String,
                                          Optional ByVal Separator As String = ",", Optional ByVal ConnectionString As String = "") As Integer
        If InfoID <= 0 OrElse String.IsNullOrEmpty(FileName) Then Return 0
        If String.IsNullOrEmpty(Separator) Then Separator = ","
        Dim wanted As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each ext As String In If(Extensions, "").Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
            Dim e As String = ext.Trim().TrimStart("."c)
            If e.Length > 0 Then wanted.Add(FileName & "." & e)
        Next
        If wanted.Count = 0 Then wanted.Add(FileName)

        Using conn As DbConnection = OpenConnection(ConnectionString)
            Using cmd As DbCommand = MakeCommand(conn,
                    "SELECT UF.FileID, UF.FileName FROM tblKBNuggetFiles NF INNER JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID " &
                    "WHERE NF.InfoID = @InfoID ORDER BY UF.FileID DESC", "@InfoID", InfoID)
                Using rdr As DbDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim name As String = If(rdr.IsDBNull(1), "", Convert.ToString(rdr.GetValue(1)))
                        If wanted.Contains(name) Then Return Convert.ToInt32(rdr.GetValue(0))
                    End While
                End Using
            End Using
        End Using
        Return 0
    End Function

    ''' <summary>Makes a new, empty info nugget and returns its InfoID.</summary>
    Public Function CreateInfoNugget(Optional ByVal Title As String = "") As Integer
        Using conn As DbConnection = OpenConnection("")
            Using cmd As DbCommand = MakeCommand(conn,
                    "INSERT INTO tblKBInfoNuggets (Title, CreatedBy, CreatedDate) VALUES (@Title, @CreatedBy, GETDATE()); SELECT SCOPE_IDENTITY();",
                    "@Title", If(Title, ""), "@CreatedBy", CurrentLoginID())
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Stores a posted file in the nugget InfoID (which must exist) and returns the new FileID. SaveAsName set:
    ''' the file is called SaveAsName plus the posted file's extension (e.g. "Photo" gives "Photo.jpg"); empty:
    ''' the posted file's own name. ReplacesFileID: a file of the same nugget that the new one replaces.
    ''' </summary>
    Public Function SavePostedFileToNugget(ByVal InfoID As Integer, ByVal PostedFile As HttpPostedFile,
                                           Optional ByVal SaveAsName As String = "", Optional ByVal ReplacesFileID As Integer = 0) As Integer
        If PostedFile Is Nothing Then Throw New ArgumentNullException("PostedFile")
        ' Some browsers send the whole client path; only its last part is the name.
        Dim postedName As String = If(PostedFile.FileName, "")
        postedName = postedName.Substring(Math.Max(postedName.LastIndexOf("\"c), postedName.LastIndexOf("/"c)) + 1)
        Dim name As String = postedName
        If Not String.IsNullOrEmpty(SaveAsName) Then name = SaveAsName & Path.GetExtension(postedName).ToLowerInvariant()
        Return SaveFileToNugget(InfoID, name, PostedFile.InputStream, PostedFile.ContentType, ReplacesFileID)
    End Function

    ''' <summary>
    ''' Stores Content as the file FileName in the nugget InfoID (which must exist) and returns the new FileID:
    ''' a tblKBUploadFiles row, its tblKBNuggetFiles link, and the file under KBUploadPath. ReplacesFileID set
    ''' (and a file of this nugget): that file, its rows and its link are removed once the new one is stored.
    ''' </summary>
    Public Function SaveFileToNugget(ByVal InfoID As Integer, ByVal FileName As String, ByVal Content As Stream,
                                     Optional ByVal ContentType As String = "", Optional ByVal ReplacesFileID As Integer = 0) As Integer
        If InfoID <= 0 Then Throw New ArgumentException("InfoID must name an existing nugget.", "InfoID")
        If Content Is Nothing Then Throw New ArgumentNullException("Content")
        FileName = SafeFileName(FileName)
        Dim fileID As Integer

        Using conn As DbConnection = OpenConnection("")
            Using cmd As DbCommand = MakeCommand(conn,
                    "INSERT INTO tblKBUploadFiles (FileName, FilePath, ContentType, FileSize, CreatedBy, CreatedDate) " &
                    "VALUES (@FileName, NULL, @ContentType, 0, @CreatedBy, GETDATE()); SELECT SCOPE_IDENTITY();",
                    "@FileName", FileName, "@ContentType", If(ContentType, ""), "@CreatedBy", CurrentLoginID())
                fileID = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            Dim relPath As String = InfoID & "/" & fileID & "/" & FileName
            Dim fullPath As String = Path.Combine(GetUploadFolder(), InfoID.ToString(), fileID.ToString(), FileName)
            Dim size As Long
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
                Using fs As New FileStream(fullPath, FileMode.Create, FileAccess.Write)
                    If Content.CanSeek Then Content.Position = 0
                    Content.CopyTo(fs)
                    size = fs.Length
                End Using
            Catch
                ' No file on disk: the row must not stay behind.
                Using del As DbCommand = MakeCommand(conn, "DELETE FROM tblKBUploadFiles WHERE FileID = @FileID", "@FileID", fileID)
                    del.ExecuteNonQuery()
                End Using
                Throw
            End Try

            Using cmd As DbCommand = MakeCommand(conn,
                    "UPDATE tblKBUploadFiles SET FilePath = @FilePath, FileSize = @FileSize WHERE FileID = @FileID; " &
                    "INSERT INTO tblKBNuggetFiles (InfoID, FileID) VALUES (@InfoID, @FileID);",
                    "@FilePath", relPath, "@FileSize", CInt(Math.Min(size, Integer.MaxValue)), "@FileID", fileID, "@InfoID", InfoID)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        If ReplacesFileID > 0 AndAlso ReplacesFileID <> fileID Then DeleteFileFromNugget(InfoID, ReplacesFileID)
        Return fileID
    End Function

    ''' <summary>
    ''' Removes the file FileID from the nugget InfoID: its link, and (when no other nugget holds it) its
    ''' tblKBUploadFiles row and the file on disk. Returns False when the nugget does not hold that file.
    ''' </summary>
    Public Function DeleteFileFromNugget(ByVal InfoID As Integer, ByVal FileID As Integer) As Boolean
        Using conn As DbConnection = OpenConnection("")
            Dim relPath As String = Nothing
            Using cmd As DbCommand = MakeCommand(conn,
                    "SELECT UF.FilePath FROM tblKBNuggetFiles NF INNER JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID " &
                    "WHERE NF.InfoID = @InfoID AND NF.FileID = @FileID", "@InfoID", InfoID, "@FileID", FileID)
                Using rdr As DbDataReader = cmd.ExecuteReader()
                    If Not rdr.Read() Then Return False
                    relPath = If(rdr.IsDBNull(0), "", Convert.ToString(rdr.GetValue(0)))
                End Using
            End Using
            Using cmd As DbCommand = MakeCommand(conn,
                    "DELETE FROM tblKBNuggetFiles WHERE InfoID = @InfoID AND FileID = @FileID", "@InfoID", InfoID, "@FileID", FileID)
                cmd.ExecuteNonQuery()
            End Using
            Dim stillUsed As Integer
            Using cmd As DbCommand = MakeCommand(conn, "SELECT COUNT(*) FROM tblKBNuggetFiles WHERE FileID = @FileID", "@FileID", FileID)
                stillUsed = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            If stillUsed = 0 Then
                Using cmd As DbCommand = MakeCommand(conn, "DELETE FROM tblKBUploadFiles WHERE FileID = @FileID", "@FileID", FileID)
                    cmd.ExecuteNonQuery()
                End Using
                If Not String.IsNullOrEmpty(relPath) Then
                    Try
                        Dim root As String = Path.GetFullPath(GetUploadFolder())
                        Dim full As String = Path.GetFullPath(Path.Combine(root, relPath.Replace("/"c, Path.DirectorySeparatorChar)))
                        If full.StartsWith(root, StringComparison.Ordinal) AndAlso File.Exists(full) Then
                            File.Delete(full)
                            Dim dir As String = Path.GetDirectoryName(full)
                            If Directory.Exists(dir) AndAlso Directory.GetFileSystemEntries(dir).Length = 0 Then Directory.Delete(dir)
                        End If
                    Catch
                        ' The rows are gone; a file left on disk does no harm.
                    End Try
                End If
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The KBUploadPath folder on disk: "~/" paths through the ASP.NET host when running in it, else against
    ''' the application's base folder; not set: App_Data\KB.
    ''' </summary>
    Public Function GetUploadFolder() As String
        Dim setting As String = ConfigurationManager.AppSettings("KBUploadPath")
        If String.IsNullOrEmpty(setting) Then setting = "~/App_Data/KB"
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        If setting.StartsWith("~") Then
            If HostingEnvironment.IsHosted Then
                Dim mapped As String = HostingEnvironment.MapPath(setting)
                If Not String.IsNullOrEmpty(mapped) Then Return mapped
            End If
            Return Path.Combine(baseDir, setting.TrimStart("~"c).TrimStart("/"c, "\"c).Replace("/"c, Path.DirectorySeparatorChar))
        End If
        If Not Path.IsPathRooted(setting) Then Return Path.Combine(baseDir, setting)
        Return setting
    End Function

    ' ------------------------------------------------------------------ helpers

    Private Function SafeFileName(ByVal name As String) As String
        name = If(name, "").Trim()
        For Each c As Char In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        name = name.Replace("/"c, "_"c).Replace("\"c, "_"c)
        If name.Length = 0 OrElse name = "." OrElse name = ".." Then name = "file"
        Return name
    End Function

    ''' <summary>The signed-in login: the request's LoginID cookie (none or not a number: 0).</summary>
    Private Function CurrentLoginID() As Integer
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then Return 0
        Dim ck As HttpCookie = ctx.Request.Cookies("LoginID")
        Dim id As Integer
        If ck IsNot Nothing AndAlso Integer.TryParse(ck.Value, id) AndAlso id > 0 Then Return id
        Return 0
    End Function

    Private Function OpenConnection(ByVal connStr As String) As DbConnection
        Dim providerName As String = "SqlServer"
        Dim settings As ConnectionStringSettings = Nothing
        If String.IsNullOrEmpty(connStr) Then
            settings = ConfigurationManager.ConnectionStrings("VelsaVel")
            If settings Is Nothing Then Throw New ConfigurationErrorsException("Connection string 'VelsaVel' is missing.")
            connStr = settings.ConnectionString
        Else
            For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If String.Equals(cs.ConnectionString, connStr, StringComparison.Ordinal) Then
                    settings = cs
                    Exit For
                End If
            Next
        End If
        If settings IsNot Nothing AndAlso Not String.IsNullOrEmpty(settings.ProviderName) Then providerName = settings.ProviderName
        Dim conn As DbConnection = DbProviderFactories.GetFactory(providerName).CreateConnection()
        conn.ConnectionString = connStr
        conn.Open()
        Return conn
    End Function

    ''' <summary>A command on conn; Params holds name/value pairs ("@Name", value, ...), Nothing going in as NULL.</summary>
    Private Function MakeCommand(ByVal conn As DbConnection, ByVal sql As String, ParamArray Params() As Object) As DbCommand
        Dim cmd As DbCommand = conn.CreateCommand()
        cmd.CommandText = sql
        For i As Integer = 0 To Params.Length - 2 Step 2
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = CStr(Params(i))
            p.Value = If(Params(i + 1) Is Nothing, DBNull.Value, Params(i + 1))
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

End Module
