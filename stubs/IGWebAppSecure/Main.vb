' Stand-in for the host application's IGWebAppSecure library (its sign-in and page helpers). The host's sign-in
' is not rebuilt: the signed-in login is the value of the request's "LoginID" cookie (none or not a number: 0).
Imports System.Web

Public Module Main

    Public Function GetCurrentLoginID() As Integer
        Dim n As Integer
        Integer.TryParse(HttpContext.Current.Request.Cookies("LoginID")?.Value, n)
        Return Math.Max(n, 0)
    End Function

    ''' <summary>The PersonID of the signed-in login (tblCtcPersons.LoginID), 0 when none.</summary>
    Public Function GetCurrentEntityID() As Integer
        Dim LoginID As Integer = GetCurrentLoginID()
        If LoginID = 0 Then Return 0
        Return ScalarInt("SELECT TOP 1 PersonID FROM tblCtcPersons WHERE LoginID = @LoginID ORDER BY PersonID", "@LoginID", LoginID)
    End Function

    ''' <summary>The display name of the signed-in login (tblSecLogins.DispName), "" when none.</summary>
    Public Function GetCurrentDispName() As String
        Return CStr(If(Scalar("SELECT DispName FROM tblSecLogins WHERE LoginID = @LoginID", "@LoginID", GetCurrentLoginID()), ""))
    End Function

    ''' <summary>The request's application path without a trailing "/" ("" for the site root), so callers append "/...".</summary>
    Public Function GetReqAppPath() As String
        Return HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c)
    End Function

    ''' <summary>Adds a login (tblSecLogins), its password stored through dbo.fnSec_GetUserPwd as the sign-up page does; returns the new LoginID.</summary>
    Public Function AddNewUser(UserName As String, DispName As String, LoginType As String, Pwd As String) As Integer
        Return ScalarInt("INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES (@UserName, @DispName, dbo.fnSec_GetUserPwd(@UserName, @Pwd), @LoginType); SELECT SCOPE_IDENTITY();",
                         "@UserName", UserName, "@DispName", DispName, "@Pwd", Pwd, "@LoginType", LoginType)
    End Function

    ''' <summary>The script that opens URL in a new window of the given size and features, for an onclick attribute.</summary>
    Public Function JSPopupWindowCall(URL As String, WindowName As String, Width As Integer, Height As Integer,
                                      Resizable As Boolean, ScrollBars As Boolean, StatusBar As Boolean, ToolBar As Boolean) As String
        Dim YN As Func(Of Boolean, String) = Function(b) If(b, "yes", "no")
        Return "window.open('" & URL & "','" & WindowName & "','width=" & Width & ",height=" & Height & ",resizable=" & YN(Resizable) &
               ",scrollbars=" & YN(ScrollBars) & ",status=" & YN(StatusBar) & ",toolbar=" & YN(ToolBar) & "')"
    End Function

End Module
