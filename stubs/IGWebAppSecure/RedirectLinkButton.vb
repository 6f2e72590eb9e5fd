' Stand-in for the host application's IGWebAppSecure library: RedirectLinkButton, a LinkButton that sends the
' browser to its URL when clicked, as long as Redirect is True.
Imports System.Web.UI.WebControls

Public Class RedirectLinkButton
    Inherits LinkButton

    ''' <summary>Where a click sends the browser (kept in ViewState, so it survives the postback of the click).</summary>
    Public Property URL As String
        Get
            Return CStr(ViewState("URL"))
        End Get
        Set(value As String)
            ViewState("URL") = value
        End Set
    End Property

    ''' <summary>True by default; when False a click only raises Click.</summary>
    Public Property Redirect As Boolean
        Get
            Return CBool(If(ViewState("Redirect"), True))
        End Get
        Set(value As Boolean)
            ViewState("Redirect") = value
        End Set
    End Property

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        If Redirect AndAlso URL <> "" Then Page.Response.Redirect(URL)
    End Sub

End Class
