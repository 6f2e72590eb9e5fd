' Stand-in for the host application's iControls.SkinResource: a control placed in a page's head that writes
' the link to the current skin's stylesheet and nothing more. The skin folder is the session's "SkinPath"
' (set by the host's sign-in), else ~/Skins/Default; the stylesheet is StyleSheet in that folder.
Imports System.Web
Imports System.Web.UI

<ToolboxData("<{0}:SkinResource runat=""server""></{0}:SkinResource>")>
Public Class SkinResource
    Inherits Control

    ''' <summary>File name of the stylesheet in the skin folder.</summary>
    Public Property StyleSheet As String = "skin.css"

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        Dim skinPath As String = Nothing
        Dim ctx As HttpContext = HttpContext.Current
        If ctx IsNot Nothing AndAlso ctx.Session IsNot Nothing AndAlso ctx.Session("SkinPath") IsNot Nothing Then
            skinPath = CStr(ctx.Session("SkinPath"))
        End If
        If String.IsNullOrEmpty(skinPath) Then skinPath = ResolveUrl("~/Skins/Default")
        writer.Write("<link rel=""stylesheet"" type=""text/css"" href=""" &
                     HttpUtility.HtmlAttributeEncode(skinPath.TrimEnd("/"c) & "/" & StyleSheet) & """ />")
    End Sub

End Class
