' Stand-in for the host application's iControls.SingleClickConfirmationButton: a Button whose Click event the
' page handles; in the browser it asks ConfirmText first (when set) and disables itself once clicked, so the
' form posts once. The postback goes through __doPostBack, so the click still arrives although the disabled
' button posts no value of its own.
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:SingleClickConfirmationButton runat=""server""></{0}:SingleClickConfirmationButton>")>
Public Class SingleClickConfirmationButton
    Inherits Button

    ''' <summary>Question asked with confirm() before posting; empty: no question.</summary>
    Public Property ConfirmText As String
        Get
            Return CStr(If(ViewState("ConfirmText"), ""))
        End Get
        Set(value As String)
            ViewState("ConfirmText") = value
        End Set
    End Property

    Public Sub New()
        UseSubmitBehavior = False
    End Sub

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        Dim script As String = ""
        If CausesValidation Then
            script &= "if (typeof(Page_ClientValidate) == 'function' && !Page_ClientValidate('" & JsEscape(ValidationGroup) & "')) return false; "
        End If
        If ConfirmText.Length > 0 Then
            script &= "if (!confirm('" & JsEscape(ConfirmText) & "')) return false; "
        End If
        script &= "if (this.getAttribute('data-clicked') == '1') return false; this.setAttribute('data-clicked', '1'); this.disabled = true; "
        Dim userScript As String = OnClientClick
        OnClientClick = userScript & If(userScript.Length > 0 AndAlso Not userScript.TrimEnd().EndsWith(";"), "; ", "") & script
        Try
            MyBase.AddAttributesToRender(writer)
        Finally
            OnClientClick = userScript
        End Try
    End Sub

    Private Shared Function JsEscape(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("""", "\x22")
    End Function

End Class
