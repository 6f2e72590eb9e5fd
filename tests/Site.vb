' Test harness: serves a copy of the built site as the application /VelsaVel (fastcgi-mono-server4 behind nginx, as
' start.sh does) on a fresh stand-in database made from schema.sql, and the helpers the tests use to make data and
' drive pages and handlers.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' Binds the "Site" collection name to one shared Site, which xUnit builds once for every test
''' class in the collection and disposes after the last of them.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Root is the checkout (the folder holding src/VelsaVel.vbproj), Temp the per-run scratch
    ''' folder, Dir the served copy of the site inside it, Db its database file, and BaseUrl the
    ''' application's URL on the chosen port.
    ''' </summary>
    Public ReadOnly Root, Temp, Dir, Db, BaseUrl As String
    Private ReadOnly Procs As New List(Of Process)
    Private ReadOnly Http As HttpClient
    ''' <summary>
    ''' Shared by all instances and incremented atomically by Unique.
    ''' </summary>
    Private Shared Counter As Integer

    Public Sub New()
        Root = Path.GetDirectoryName(New Uri(GetType(Site).Assembly.CodeBase).LocalPath) ' not Location: xunit shadow-copies
        ' Walks up from the test assembly's folder, one level at a time, until a folder containing
        ' src/VelsaVel.vbproj is found.
        Do Until File.Exists(Path.Combine(Root, "src", "VelsaVel.vbproj")) : Root = Path.GetDirectoryName(Root) : Loop
        Dim src = Path.Combine(Root, "src")
        ' A random eight-hex-digit suffix keeps concurrent or kept runs apart.
        Temp = Path.Combine(Path.GetTempPath(), "velsavel-tests-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Dir = Path.Combine(Temp, "site")
        Directory.CreateDirectory(Dir)
        For Each f In Directory.GetFiles(src)
            ' Only the top-level pages, handlers and web.config of src are served, plus bin, which
            ' is copied whole below.
            If f.EndsWith(".aspx") OrElse f.EndsWith(".ashx") OrElse f.EndsWith("web.config") Then File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        CopyDir(Path.Combine(src, "bin"), Path.Combine(Dir, "bin"))
        ' These are the App_Data folders the site writes into; Mails reads Mail as the pickup
        ' folder.
        For Each d In {"Mail", "Logs", "KB", "Files"} : Directory.CreateDirectory(Path.Combine(Dir, "App_Data", d)) : Next
        Db = Path.Combine(Dir, "App_Data", "VelsaVel.db")
        ' Builds a fresh database file from schema.sql, so each fixture starts with only what the
        ' schema creates.
        SqlServer.Setup.RunScripts(Db, Path.Combine(Root, "stubs", "SqlServer", "schema.sql"))

        ' Two loopback ports: web for nginx and fcgi for the Mono FastCGI server.
        Dim web = FreePort(), fcgi = FreePort()
        ' Every path nginx writes to (pid, logs, temp bodies) points into Temp, so it needs no
        ' system folders; the location aliases /VelsaVel/ to Dir and passes requests to fcgi, with
        ' SCRIPT_FILENAME set to the aliased file and an empty PATH_INFO.
        Dim conf = $"daemon off; pid {Temp}/nginx.pid; error_log {Temp}/error.log; worker_processes 1;
events {{ worker_connections 256; }}
http {{ access_log {Temp}/access.log; client_body_temp_path {Temp}/body; fastcgi_temp_path {Temp}/fastcgi;
  proxy_temp_path {Temp}/proxy; uwsgi_temp_path {Temp}/uwsgi; scgi_temp_path {Temp}/scgi; client_max_body_size 50m;
  server {{ listen 127.0.0.1:{web};
    location /VelsaVel/ {{ alias {Dir}/; fastcgi_pass 127.0.0.1:{fcgi}; include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME $request_filename; fastcgi_param PATH_INFO """"; }} }} }}"
        File.WriteAllText(Path.Combine(Temp, "nginx.conf"), conf)
        ' exec replaces the shell with the server, so the PID kept in Procs is the server's own
        ' and StopAll's kill reaches it.
        Start($"exec fastcgi-mono-server4 /applications=/VelsaVel:{Dir}/ /socket=tcp:127.0.0.1:{fcgi} >{Temp}/fastcgi.log 2>&1")
        Start($"exec nginx -p {Temp} -e {Temp}/error.log -c {Temp}/nginx.conf")

        BaseUrl = $"http://127.0.0.1:{web}/VelsaVel/"
        ' There is no cookie jar because Send sets the LoginID cookie on each request, and
        ' redirects are not followed so Click can read the Location header.
        Http = New HttpClient(New HttpClientHandler With {.UseCookies = False, .AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromMinutes(5)}
        Dim until = Now.AddSeconds(90)
        Do
            Try
                ' nginx answers 502 Bad Gateway until FastCGI is up, so any other status means the
                ' whole chain answers; connection errors from before nginx listens are swallowed
                ' and retried every 300 ms.
                If Http.GetAsync(BaseUrl & "web.config").Result.StatusCode <> HttpStatusCode.BadGateway Then Exit Do
            Catch ex As Exception
            End Try
            ' After 90 s both servers are stopped and fastcgi.log is put into the failure message.
            If Now > until Then
                StopAll()
                Throw New Exception("the site did not answer; its logs are in " & Temp & ": " & File.ReadAllText(Path.Combine(Temp, "fastcgi.log")))
            End If
            Threading.Thread.Sleep(300)
        Loop
    End Sub

    Private Sub Start(cmd As String)
        ' The command is wrapped in double quotes for sh -c, so it must contain no double quotes
        ' itself.
        Dim psi As New ProcessStartInfo("/bin/sh", "-c """ & cmd & """") With {.UseShellExecute = False}
        ' stubs comes first on PATH, so a command found there runs instead of the system's.
        psi.EnvironmentVariables("PATH") = Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        ' MONO_IOMAP=all has Mono resolve file paths regardless of case and backslashes.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Procs.Add(Process.Start(psi))
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the OS choose a free port, and the listener stops at once so the server can
        ' bind that port.
        l.Start() : FreePort = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
    End Function

    Private Shared Sub CopyDir(from As String, dest As String)
        Directory.CreateDirectory(dest)
        For Each f In Directory.GetFiles(from) : File.Copy(f, Path.Combine(dest, Path.GetFileName(f))) : Next
        For Each d In Directory.GetDirectories(from) : CopyDir(d, Path.Combine(dest, Path.GetFileName(d))) : Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll()
        ' Setting KEEP_TEST_SITE leaves Temp, with its logs and database, in place for inspection.
        If Environment.GetEnvironmentVariable("KEEP_TEST_SITE") Is Nothing Then Directory.Delete(Temp, True)
    End Sub

    ''' <summary>Ends the two servers this fixture started, by their PIDs (TERM, then KILL after 15 s).</summary>
    Private Sub StopAll()
        For Each p In Procs
            ' TERM goes to every live server before waiting on any, so they shut down together.
            If Not p.HasExited Then Process.Start("kill", "-TERM " & p.Id).WaitForExit()
        Next
        For Each p In Procs
            If Not p.WaitForExit(15000) Then p.Kill()
        Next
        ' Cleared so that a second call has nothing left to wait on.
        Procs.Clear()
    End Sub

    ' ---- data ----

    ''' <summary>A name no other test uses, e.g. "Tan3f9a21".</summary>
    Public Shared Function Unique(prefix As String) As String
        ' Builds prefix, then the next counter value, then five hex digits of a new GUID: the
        ' third call with "Tan" gives "Tan3" followed by five hex digits.
        Return prefix & Threading.Interlocked.Increment(Counter) & Guid.NewGuid().ToString("N").Substring(0, 5)
    End Function

    ''' <summary>Runs sql on the site's database with args bound as @p0, @p1, ...; returns the first column of the first row.</summary>
    Public Function Exec(sql As String, ParamArray args() As Object) As Object
        ' Also used for statements without results, whose scalar callers ignore.
        Return Run(sql, args, Function(cmd) cmd.ExecuteScalar())
    End Function

    ''' <summary>Runs an INSERT and returns SCOPE_IDENTITY().</summary>
    Public Function Insert(sql As String, ParamArray args() As Object) As Integer
        ' The identity query rides in the same command, so it runs on the same connection as the
        ' insert that made the row.
        Return CInt(Exec(sql & "; SELECT SCOPE_IDENTITY()", args))
    End Function

    Public Function Rows(sql As String, ParamArray args() As Object) As DataTable
        Return Run(sql, args, Function(cmd)
                                  Dim t As New DataTable()
                                  ' The reader is drained into the table before Run's connection
                                  ' closes.
                                  Using r = cmd.ExecuteReader() : t.Load(r) : End Using
                                  Return t
                              End Function)
    End Function

    ''' <summary>Runs work on a command for sql on the site's database, args bound as @p0, @p1, ...</summary>
    Private Function Run(Of T)(sql As String, args() As Object, work As Func(Of Common.DbCommand, T)) As T
        ' Each call opens a new connection, so nothing is held open between calls.
        Using cn = SqlServer.SqlServerFactory.Instance.CreateConnection()
            cn.ConnectionString = "Data Source=" & Db
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To args.Length - 1
                    Dim p = cmd.CreateParameter()
                    ' Nothing is bound as DBNull, so a Nothing argument writes SQL NULL.
                    p.ParameterName = "@p" & i : p.Value = If(args(i), DBNull.Value)
                    cmd.Parameters.Add(p)
                Next
                Return work(cmd)
            End Using
        End Using
    End Function

    Public Class Person
        ''' <summary>
        ''' Filled in by NewPerson: LoginID feeds Send's cookie, and RoleID is used for tags and
        ''' email.
        ''' </summary>
        Public LoginID, PersonID, RoleID As Integer
        Public First, Last, Name, Email, Key As String
    End Class

    ''' <summary>A login, a person on it (DisplayName "Last First") and the person's personal role, all names unique.</summary>
    Public Function NewPerson(Optional sex As String = "M", Optional last As String = Nothing) As Person
        ' Key serves as both the login's UserName and the person's EntityKey; last may be given to
        ' share a surname between people.
        Dim p As New Person With {.First = Unique("Ann"), .Last = If(last, Unique("Tan")), .Key = Unique("P")}
        p.Name = p.Last & " " & p.First
        p.Email = p.First.ToLower() & "@example.com"
        ' The login is made first, then the person pointing to it, then the role pointing to the
        ' person, each ID coming from Insert.
        p.LoginID = Insert("INSERT INTO tblSecLogins (UserName, DispName) VALUES (@p0, @p1)", p.Key, p.Name)
        p.PersonID = Insert("INSERT INTO tblCtcPersons (FirstName, LastName, DisplayName, Sex, EntityKey, LoginID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                            p.First, p.Last, p.Name, sex, p.Key, p.LoginID)
        p.RoleID = Insert("INSERT INTO tblCtcRoles (PersonID, Email1) VALUES (@p0, @p1)", p.PersonID, p.Email)
        Return p
    End Function

    ''' <summary>Puts the person's login in the security group of that name (made when missing).</summary>
    Public Sub SecGroup(p As Person, name As String)
        Dim id = Exec("SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName = @p0", name)
        ' When the lookup gives Nothing the group is created; the membership insert follows either
        ' way.
        If id Is Nothing Then id = Insert("INSERT INTO tblSecGroups (SecGroupName) VALUES (@p0)", name)
        Exec("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (@p0, @p1)", id, p.LoginID)
    End Sub

    ''' <summary>A group (unique name unless given) with one role of that bit mask; returns the GroupID.</summary>
    Public Function NewGroup(type As String, roleName As String, bitMask As Integer, Optional name As String = Nothing) As Integer
        ' @p0 is bound twice, so GroupCode always equals GroupName.
        Dim g = Insert("INSERT INTO tblCtcGroups (GroupName, GroupType, GroupCode) VALUES (@p0, @p1, @p0)", If(name, Unique("Grp")), type)
        AddRole(g, roleName, bitMask)
        Return g
    End Function

    ''' <summary>Adds a role to a group: its tag "GroupType\GroupName(RoleName)" (tblCtcTagNames, tblCtcGroupRoles).</summary>
    Public Function AddRole(groupId As Integer, roleName As String, bitMask As Integer) As String
        Dim g = Rows("SELECT GroupType, GroupName FROM tblCtcGroups WHERE GroupID = @p0", groupId).Rows(0)
        ' GroupType "Cell", GroupName "Grp4a1b2c" and role "Leader" give "Cell\Grp4a1b2c(Leader)".
        Dim tag = g(0) & "\" & g(1) & "(" & roleName & ")"
        ' The tag name row goes in before the group role that names it.
        Exec("INSERT INTO tblCtcTagNames (TagName) VALUES (@p0)", tag)
        Exec("INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (@p0, @p1, @p2, @p3)", groupId, tag, roleName, bitMask)
        Return tag
    End Function

    Public Function TagOf(groupId As Integer, roleName As String) As String
        ' Gives Nothing when the group has no role of that name.
        Return CStr(Exec("SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = @p0 AND RoleName = @p1", groupId, roleName))
    End Function

    ''' <summary>Gives the person's personal role the group role's tag.</summary>
    Public Sub Join(p As Person, groupId As Integer, roleName As String)
        ' The tag must already exist from NewGroup or AddRole; Join only links the person's role
        ' to it.
        Exec("INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (@p0, @p1)", p.RoleID, TagOf(groupId, roleName))
    End Sub

    ''' <summary>Gives the person a photo: a nugget on their role holding Photo.jpg (a file under App_Data/KB); returns its FileID.</summary>
    Public Function Photo(p As Person) As Integer
        Dim info = Insert("INSERT INTO tblKBInfoNuggets (Title) VALUES ('Photo')")
        ' The role points at the nugget, and the nugget points at the file row through
        ' tblKBNuggetFiles.
        Exec("UPDATE tblCtcRoles SET InfoID = @p0 WHERE RoleID = @p1", info, p.RoleID)
        ' The disk name carries the PersonID so different people's photos do not overwrite each
        ' other, while FileName stays "Photo.jpg" and FilePath holds the disk name.
        Dim name = "photo" & p.PersonID & ".jpg"
        File.WriteAllBytes(Path.Combine(Dir, "App_Data", "KB", name), {255, 216, 255, 217})
        Dim f = Insert("INSERT INTO tblKBUploadFiles (FileName, FilePath, ContentType) VALUES ('Photo.jpg', @p0, 'image/jpeg')", name)
        Exec("INSERT INTO tblKBNuggetFiles (InfoID, FileID) VALUES (@p0, @p1)", info, f)
        Return f
    End Function

    ''' <summary>A new Singapore postal code in tblCtcAddrLookup: block "21", street "[code] Orchard Road", building "Tower [code]".</summary>
    Public Function NewPostalCode() As String
        ' Codes count up from 510000 by the table's row count: with 3 rows the new code is
        ' "510003".
        Dim code = CStr(CInt(Exec("SELECT COUNT(*) FROM tblCtcAddrLookup")) + 510000)
        Exec("INSERT INTO tblCtcAddrLookup (Country, PostalCode, AddrP1, AddrP2, AddrP3, AddrP4) VALUES ('Singapore', @p0, '21', '', @p1, @p2)",
             code, code & " Orchard Road", "Tower " & code)
        Return code
    End Function

    ''' <summary>Adds the tblCtcLookup row (LookupKey = Description) when missing.</summary>
    Public Sub Lookup(cat As String, key As String, Optional dispOrder As Integer = 0)
        ' Inserts only when the (cat, key) pair is absent, so repeated calls add nothing.
        If CInt(Exec("SELECT COUNT(*) FROM tblCtcLookup WHERE LookupCat = @p0 AND LookupKey = @p1", cat, key)) = 0 Then
            Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (@p0, @p1, @p1, @p2)", cat, key, dispOrder)
        End If
    End Sub

    ' ---- http ----

    Public Function Send(method As HttpMethod, url As String, loginId As Integer, Optional content As HttpContent = Nothing) As HttpResponseMessage
        ' A url starting with http is used as it is; anything else is taken relative to BaseUrl.
        Dim req As New HttpRequestMessage(method, If(url.StartsWith("http"), url, BaseUrl & url)) With {.Content = content}
        ' Sign-in is nothing but the LoginID cookie, and login 0 sends none.
        If loginId <> 0 Then req.Headers.Add("Cookie", "LoginID=" & loginId)
        Return Http.SendAsync(req).Result
    End Function

    ''' <summary>GETs a page or handler as the signed-in login (0: nobody) and returns the body.</summary>
    Public Function GetPage(url As String, loginId As Integer) As String
        Return Send(HttpMethod.Get, url, loginId).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Posts the form of html (the page as last received from url) back as a browser would: its inputs, selects and
    ''' textareas with fields overriding them (key = name, or the control ID the name ends with), plus the button's
    ''' name=value (button) or __EVENTTARGET (target: a link button's or auto-postback control's ID or UniqueID).
    ''' files: input name (or ID) -> (file name, bytes), sent as multipart.
    ''' </summary>
    Public Function PostBack(url As String, html As String, loginId As Integer, Optional button As String = Nothing,
                             Optional target As String = Nothing, Optional fields As Dictionary(Of String, String) = Nothing,
                             Optional files As Dictionary(Of String, Tuple(Of String, Byte())) = Nothing) As String
        Return PostBackResponse(url, html, loginId, button, target, fields, files).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Clicks a link button (ID) of the page and returns where it redirects to.</summary>
    Public Function Click(url As String, html As String, loginId As Integer, linkId As String) As String
        ' Only a target is set, so the form posts as a postback from that link.
        Dim r = PostBackResponse(url, html, loginId, target:=linkId)
        Assert.True(r.Headers.Location IsNot Nothing, "no redirect from " & linkId & ": " & r.Content.ReadAsStringAsync().Result)
        Return r.Headers.Location.OriginalString
    End Function

    Public Function PostBackResponse(url As String, html As String, loginId As Integer, Optional button As String = Nothing,
                             Optional target As String = Nothing, Optional fields As Dictionary(Of String, String) = Nothing,
                             Optional files As Dictionary(Of String, Tuple(Of String, Byte())) = Nothing) As HttpResponseMessage
        ' Only the first form of the page is posted, and its attribute text (group 1) later gives
        ' the action.
        Dim form = Regex.Match(html, "<form\b([^>]*)>(.*?)</form>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Assert.True(form.Success, "no form in: " & Left(html, 2000))
        Dim body = form.Groups(2).Value
        Dim values As New List(Of KeyValuePair(Of String, String))
        Dim names As New List(Of String)
        For Each m As Match In Regex.Matches(body, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            ' An input without a type counts as text.
            Dim name = Attr(m.Value, "name"), type = If(Attr(m.Value, "type"), "text").ToLower()
            If name Is Nothing Then Continue For
            ' Every named input is recorded, buttons and file inputs included, so find can locate
            ' them even though they are not posted by default.
            names.Add(name)
            If {"submit", "button", "image", "file", "reset"}.Contains(type) Then Continue For
            ' Unchecked checkboxes and radios are left out as a browser leaves them; a checked
            ' checkbox without a value sends "on".
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\schecked", RegexOptions.IgnoreCase) Then Continue For
            ' Any tag containing " disabled" is skipped.
            If m.Value.Contains(" disabled") Then Continue For
            values.Add(New KeyValuePair(Of String, String)(name, If(Attr(m.Value, "value"), If(type = "checkbox", "on", ""))))
        Next
        For Each m As Match In Regex.Matches(body, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim name = Attr(m.Groups(1).Value, "name")
            ' A disabled select is neither posted nor findable.
            If name Is Nothing OrElse m.Groups(1).Value.Contains(" disabled") Then Continue For
            names.Add(name)
            Dim opts = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match)().Select(Function(o) o.Value).ToList()
            ' The first option whose tag mentions selected wins, otherwise the first option; a
            ' select with no options posts nothing.
            Dim sel = If(opts.FirstOrDefault(Function(o) o.Contains("selected")), opts.FirstOrDefault())
            If sel IsNot Nothing Then values.Add(New KeyValuePair(Of String, String)(name, Attr(sel, "value")))
        Next
        For Each m As Match In Regex.Matches(body, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim name = Attr(m.Groups(1).Value, "name")
            If name Is Nothing Then Continue For
            names.Add(name)
            ' The content is decoded and one leading newline dropped, as HTML parsing drops it
            ' after <textarea>.
            values.Add(New KeyValuePair(Of String, String)(name, Regex.Replace(WebUtility.HtmlDecode(m.Groups(2).Value), "^\r?\n", "")))
        Next
        Dim find = Function(key As String) As String
                       ' Matches the exact name or the part after a $ in an ASP.NET UniqueID, so
                       ' "txtMsg" finds "ctl00$Main$txtMsg"; the first match in form order wins,
                       ' and a miss fails the test.
                       Dim n = names.FirstOrDefault(Function(x) x = key OrElse x.EndsWith("$" & key))
                       Assert.True(n IsNot Nothing, "no form field " & key)
                       Return n
                   End Function
        Dim setValue = Sub(name As String, value As String)
                           ' Removes every earlier pair for the name, so an override replaces the
                           ' value instead of adding a duplicate.
                           values.RemoveAll(Function(kv) kv.Key = name)
                           values.Add(New KeyValuePair(Of String, String)(name, value))
                       End Sub
        If fields IsNot Nothing Then
            For Each kv In fields : setValue(find(kv.Key), kv.Value) : Next
        End If
        If button IsNot Nothing Then
            Dim n = find(button)
            ' Only the clicked button's name=value is sent, with its value attribute or an empty
            ' string.
            Dim input = Regex.Matches(body, "<input\b[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match)().First(Function(x) Attr(x.Value, "name") = n)
            setValue(n, If(Attr(input.Value, "value"), ""))
        End If
        If target IsNot Nothing Then
            ' A target containing $ is taken as a full UniqueID; otherwise the ID is looked up
            ' first among the __doPostBack('...') calls in the decoded page, then among the field
            ' names.
            If Not target.Contains("$") Then
                Dim t = Regex.Matches(WebUtility.HtmlDecode(body), "__doPostBack\('([^']*)'").Cast(Of Match)().
                    Select(Function(x) x.Groups(1).Value).FirstOrDefault(Function(x) x = target OrElse x.EndsWith("$" & target))
                target = If(t, names.FirstOrDefault(Function(x) x = target OrElse x.EndsWith("$" & target)))
                Assert.True(target IsNot Nothing, "no postback target " & target)
            End If
            setValue("__EVENTTARGET", target)
            ' An __EVENTARGUMENT already in the form is kept; otherwise an empty one is added.
            If Not values.Any(Function(kv) kv.Key = "__EVENTARGUMENT") Then setValue("__EVENTARGUMENT", "")
        End If
        Dim content As HttpContent
        ' Without files the post is url-encoded; with files it is multipart, with each part name
        ' quoted.
        If files Is Nothing Then
            content = New FormUrlEncodedContent(values)
        Else
            Dim mp As New MultipartFormDataContent()
            For Each kv In values : mp.Add(New StringContent(kv.Value), """" & kv.Key & """") : Next
            For Each kv In files
                Dim part As New ByteArrayContent(kv.Value.Item2)
                part.Headers.ContentType = New Headers.MediaTypeHeaderValue(System.Web.MimeMapping.GetMimeMapping(kv.Value.Item1)) ' as a browser sends it
                ' File inputs are found by name or ID, the same way as fields.
                mp.Add(part, """" & find(kv.Key) & """", """" & kv.Value.Item1 & """")
            Next
            content = mp
        End If
        Dim action = WebUtility.HtmlDecode(If(Attr(form.Groups(1).Value, "action"), ""))
        ' The action is resolved against the page's URL, so a relative action such as
        ' "Page.aspx?x=1" lands beside the page, and an empty one posts back to url itself.
        Dim target2 = New Uri(New Uri(If(url.StartsWith("http"), url, BaseUrl & url)), action)
        Return Send(HttpMethod.Post, target2.ToString(), loginId, content)
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        ' Reads attribute values in double or single quotes; an unquoted value is not found and
        ' gives Nothing.
        Dim m = Regex.Match(tag, "\s" & name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return WebUtility.HtmlDecode(If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value))
    End Function

    ''' <summary>POSTs Action and data (plus more form fields) to JSON.ashx; returns the parsed answer's "d".</summary>
    Public Function Json(action As String, data As String, loginId As Integer, ParamArray more() As String) As Object
        Dim f As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("Action", action)}
        If data IsNot Nothing Then f.Add(New KeyValuePair(Of String, String)("data", data))
        ' more holds name, value pairs, taken two at a time.
        For i = 0 To more.Length - 1 Step 2 : f.Add(New KeyValuePair(Of String, String)(more(i), more(i + 1))) : Next
        Dim text = Send(HttpMethod.Post, "JSON.ashx", loginId, New FormUrlEncodedContent(f)).Content.ReadAsStringAsync().Result
        Try
            ' The answer must parse as a JSON object, and its "d" member is returned as the
            ' serializer's object graph.
            Return New JavaScriptSerializer().DeserializeObject(text)("d")
        Catch ex As Exception
            ' A parse failure carries the first 2000 characters of the answer.
            Throw New Exception("not a JSON answer: " & Left(text, 2000), ex)
        End Try
    End Function

    ''' <summary>The .eml files of the mail pickup folder.</summary>
    Public Function Mails() As String()
        ' Reads every .eml in the shared pickup folder from all tests so far, so callers filter by
        ' unique names.
        Return Directory.GetFiles(Path.Combine(Dir, "App_Data", "Mail"), "*.eml").Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function
End Class
