' Stand-in for the host application's IGWebAppSecure library: RedirectLinkButton, a LinkButton that sends the
' browser to its URL when clicked, as long as Redirect is True.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:RedirectLinkButton runat=""server""></{0}:RedirectLinkButton>")>
Public Class RedirectLinkButton
    Inherits LinkButton

    ''' <summary>Where a click sends the browser (kept in ViewState, so it survives the postback of the click).</summary>
    <DefaultValue("")>
    Public Property URL As String
        Get
            Dim v As Object = ViewState("URL")
            Return If(v Is Nothing, "", CStr(v))
        End Get
        Set(value As String)
            ViewState("URL") = value
        End Set
    End Property

    ''' <summary>When False a click only raises Click and does not redirect.</summary>
    <DefaultValue(True)>
    Public Property Redirect As Boolean
        Get
            Dim v As Object = ViewState("Redirect")
            Return If(v Is Nothing, True, CBool(v))
        End Get
        Set(value As Boolean)
            ViewState("Redirect") = value
        End Set
    End Property

    ' The target is also written out as data-url, so the page shows where the link leads.
    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        MyBase.AddAttributesToRender(writer)
        If Redirect AndAlso Len(URL) > 0 Then writer.AddAttribute("data-url", TargetUrl())
    End Sub

    ' URL, with a leading "~" resolved against the application.
    Private Function TargetUrl() As String
        Dim u As String = URL
        If u.StartsWith("~") Then Return ResolveUrl(u)
        Return u
    End Function

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        If Redirect AndAlso Len(URL) > 0 AndAlso Page IsNot Nothing Then
            Page.Response.Redirect(TargetUrl())
        End If
    End Sub

End Class
