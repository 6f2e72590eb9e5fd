' Stand-in for the host application's iControls.SkinResource: a control placed in a page's head that writes
' the link to the current skin's stylesheet and nothing more. The skin folder is the session's "SkinPath"
' (set by the host's sign-in), else ~/Skins/Default; the stylesheet is skin.css in that folder.
Imports System.Web.UI

Public Class SkinResource
    Inherits Control

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<link rel=""stylesheet"" type=""text/css"" href=""" & If(Context.Session("SkinPath"), ResolveUrl("~/Skins/Default")) & "/skin.css"" />")
    End Sub

End Class
