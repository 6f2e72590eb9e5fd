' Stand-in for the host application's iContact library: the contact picker text boxes. iContactPickerACTB shows the
' picked contact as "DisplayName (RoleID)" and, on postback, takes the RoleID from the posted text.
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls

''' <summary>A text box for picking a contact.</summary>
Public Class iContactPickerTextBox
    Inherits TextBox

    Public Enum PickerType
        Contact
    End Enum
End Class

''' <summary>A contact picker whose Text reads "DisplayName (RoleID)"; RoleID is the picked role (-1 clears the pick).</summary>
Public Class iContactPickerACTB
    Inherits iContactPickerTextBox

    ''' <summary>Raised after a postback that changed the picked role.</summary>
    Public Event OnChange As EventHandler

    Public Property RoleID As Integer
        Get
            Return CInt(If(ViewState("RoleID"), 0))
        End Get
        Set(value As Integer)
            ViewState("RoleID") = Math.Max(value, 0)
            If value <= 0 Then Text = ""
        End Set
    End Property

    ' The picked role is the number in the last brackets of the posted text.
    Protected Overrides Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean
        MyBase.LoadPostData(postDataKey, postCollection)
        Dim posted As Integer = CInt(Val(Regex.Match(Text, "\((\d+)\)\s*$").Groups(1).Value))
        If posted = RoleID Then Return False
        ViewState("RoleID") = posted
        Return True
    End Function

    Protected Overrides Sub RaisePostDataChangedEvent()
        MyBase.RaisePostDataChangedEvent()
        RaiseEvent OnChange(Me, EventArgs.Empty)
    End Sub
End Class
