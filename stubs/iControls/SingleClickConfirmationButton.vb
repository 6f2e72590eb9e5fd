' Stand-in for the host application's iControls.SingleClickConfirmationButton: a Button whose Click event the
' page handles, disabled in the browser once clicked so the form posts once. The postback goes through
' __doPostBack, so the click still arrives although the disabled button posts no value of its own.
Imports System.Web.UI.WebControls

Public Class SingleClickConfirmationButton
    Inherits Button

    Public Sub New()
        UseSubmitBehavior = False
        OnClientClick = "this.disabled = true;"
    End Sub

End Class
