' Stand-in for the host application's IGWebAppSecure library (its sign-in and page helpers). The host's sign-in
' is not rebuilt: the signed-in login is the value of the request's "LoginID" cookie (none or invalid: 0).
Imports System.Web

Public Module Main

    Private Const CurrentLoginKey As String = "IGWebAppSecure.CurrentLoginID"

    ''' <summary>The signed-in login: the request's "LoginID" cookie when it names a row of tblSecLogins, else 0.</summary>
    Public Function GetCurrentLoginID() As Integer
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then Return 0
        If ctx.Items.Contains(CurrentLoginKey) Then Return CInt(ctx.Items(CurrentLoginKey))
        Dim LoginID As Integer = 0
        Try
            Dim cookie As HttpCookie = ctx.Request.Cookies("LoginID")
            If cookie IsNot Nothing Then
                Dim n As Integer
                If Integer.TryParse(Trim(cookie.Value), n) AndAlso n > 0 Then
                    If ToInt(Scalar("SELECT COUNT(*) FROM tblSecLogins WHERE LoginID = @LoginID", "@LoginID", n)) > 0 Then LoginID = n
                End If
            End If
        Catch ex As HttpException
            LoginID = 0     ' no request in this context
        End Try
        ctx.Items(CurrentLoginKey) = LoginID
        Return LoginID
    End Function

    ''' <summary>The PersonID of the signed-in login (tblCtcPersons.LoginID), 0 when none.</summary>
    Public Function GetCurrentEntityID() As Integer
        Dim LoginID As Integer = GetCurrentLoginID()
        If LoginID <= 0 Then Return 0
        Return ToInt(Scalar("SELECT TOP 1 PersonID FROM tblCtcPersons WHERE LoginID = @LoginID ORDER BY PersonID", "@LoginID", LoginID))
    End Function

    ''' <summary>The display name of the signed-in login (tblSecLogins.DispName), "" when none.</summary>
    Public Function GetCurrentDispName() As String
        Dim LoginID As Integer = GetCurrentLoginID()
        If LoginID <= 0 Then Return ""
        Dim v As Object = Scalar("SELECT DispName FROM tblSecLogins WHERE LoginID = @LoginID", "@LoginID", LoginID)
        If v Is Nothing Then Return ""
        Return CStr(v)
    End Function

    ''' <summary>The request's application path without a trailing "/" ("" for the site root), so callers append "/...".</summary>
    Public Function GetReqAppPath() As String
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then Return ""
        Dim p As String = ctx.Request.ApplicationPath
        If p Is Nothing Then Return ""
        Return p.TrimEnd("/"c)
    End Function

    ''' <summary>
    ''' Adds a login (tblSecLogins) with its password stored through dbo.fnSec_GetUserPwd, as the sign-up page does;
    ''' returns the new LoginID, or 0 when the user name is empty or already taken.
    ''' </summary>
    Public Function AddNewUser(UserName As String, DispName As String, Optional LoginType As String = "A", Optional Pwd As String = "") As Integer
        UserName = Trim(If(UserName, ""))
        If UserName.Length = 0 Then Return 0
        If ToInt(Scalar("SELECT COUNT(*) FROM tblSecLogins WHERE UserName = @UserName", "@UserName", UserName)) > 0 Then Return 0
        Return ToInt(Scalar("INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES (@UserName, @DispName, dbo.fnSec_GetUserPwd(@UserName, @Pwd), @LoginType); " &
                            "SELECT SCOPE_IDENTITY();",
                            "@UserName", UserName, "@DispName", If(DispName, ""), "@Pwd", If(Pwd, ""), "@LoginType", LoginType))
    End Function

    ''' <summary>
    ''' The script that opens URL in a new window of the given size, for an onclick attribute (callers append
    ''' "; return false"). The flags switch the window's resizing, scroll bars, status bar and tool bar.
    ''' </summary>
    Public Function JSPopupWindowCall(URL As String, WindowName As String, Optional Width As Integer = 800, Optional Height As Integer = 600,
                                      Optional Resizable As Boolean = True, Optional ScrollBars As Boolean = True,
                                      Optional StatusBar As Boolean = False, Optional ToolBar As Boolean = False) As String
        Dim features As String = "width=" & Width & ",height=" & Height &
            ",resizable=" & YesNo(Resizable) & ",scrollbars=" & YesNo(ScrollBars) &
            ",status=" & YesNo(StatusBar) & ",toolbar=" & YesNo(ToolBar)
        Return "window.open('" & JSString(URL) & "','" & JSString(WindowName) & "','" & features & "')"
    End Function

    Private Function YesNo(b As Boolean) As String
        Return If(b, "yes", "no")
    End Function

    Private Function JSString(s As String) As String
        Return If(s, "").Replace("\", "\\").Replace("'", "\'").Replace("""", "\x22").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("<", "\x3c")
    End Function

End Module
