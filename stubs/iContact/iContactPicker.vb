' Stand-in for the host application's iContact library: the contact picker text boxes. iContactPickerACTB shows the
' picked contact as "DisplayName (RoleID)" and, on postback, takes the RoleID from the posted text.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>A text box for picking a contact.</summary>
<ToolboxData("<{0}:iContactPickerTextBox runat=""server""></{0}:iContactPickerTextBox>")>
Public Class iContactPickerTextBox
    Inherits TextBox

    ''' <summary>What a picker picks.</summary>
    Public Enum PickerType
        Contact = 0
        Person = 1
        Organisation = 2
    End Enum

    ''' <summary>What this picker picks (Contact by default).</summary>
    <DefaultValue(PickerType.Contact)>
    Public Property Picks As PickerType
        Get
            Dim v As Object = ViewState("Picks")
            Return If(v Is Nothing, PickerType.Contact, CType(v, PickerType))
        End Get
        Set(value As PickerType)
            ViewState("Picks") = value
        End Set
    End Property

    ''' <summary>"DisplayName (RoleID)" for a role, "" when the role does not exist.</summary>
    Public Shared Function RoleText(RoleID As Integer) As String
        If RoleID <= 0 Then Return ""
        Dim v As Object = Scalar("SELECT P.DisplayName FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE R.RoleID = @RoleID",
                                 "@RoleID", RoleID)
        If v Is Nothing AndAlso ToInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE RoleID = @RoleID", "@RoleID", RoleID)) = 0 Then Return ""
        Return If(v Is Nothing, "", CStr(v)) & " (" & RoleID & ")"
    End Function

    ''' <summary>The RoleID in a "DisplayName (RoleID)" text (the number in its last brackets); 0 when none.</summary>
    Public Shared Function ParseRoleID(Text As String) As Integer
        If String.IsNullOrEmpty(Text) Then Return 0
        Dim last As Integer = Text.LastIndexOf(")"c)
        If last < 0 Then Return 0
        Dim start As Integer = Text.LastIndexOf("("c, last)
        If start < 0 Then Return 0
        Dim n As Integer
        If Integer.TryParse(Text.Substring(start + 1, last - start - 1).Trim(), n) AndAlso n > 0 Then Return n
        Return 0
    End Function
End Class

''' <summary>
''' A contact picker whose Text reads "DisplayName (RoleID)". RoleID is the picked role (setting -1 or 0 clears the
''' pick); on postback the RoleID is taken from the posted text and OnChange is raised when it changed.
''' </summary>
<ToolboxData("<{0}:iContactPickerACTB runat=""server""></{0}:iContactPickerACTB>"), DefaultEvent("OnChange")>
Public Class iContactPickerACTB
    Inherits iContactPickerTextBox

    ''' <summary>Raised after a postback that changed the picked role.</summary>
    Public Event OnChange As EventHandler

    ''' <summary>The picked role (0 when none). Setting it shows "DisplayName (RoleID)"; -1 (or 0) clears the box.</summary>
    <DefaultValue(0)>
    Public Property RoleID As Integer
        Get
            Dim v As Object = ViewState("RoleID")
            Return If(v Is Nothing, 0, CInt(v))
        End Get
        Set(value As Integer)
            If value <= 0 Then
                ViewState("RoleID") = 0
                Text = ""
            Else
                Dim t As String = RoleText(value)
                ViewState("RoleID") = If(t.Length > 0, value, 0)
                Text = t
            End If
        End Set
    End Property

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Attributes("autocomplete") = "off"
        Attributes("data-ictc-picker") = "JSON.ashx?Action=UserAutoComplete"
    End Sub

    Protected Overrides Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean
        MyBase.LoadPostData(postDataKey, postCollection)
        Dim posted As Integer = ParseRoleID(Text)
        If posted > 0 AndAlso ToInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE RoleID = @RoleID", "@RoleID", posted)) = 0 Then posted = 0
        If posted = RoleID Then Return False
        ViewState("RoleID") = posted
        Return True
    End Function

    Protected Overrides Sub RaisePostDataChangedEvent()
        MyBase.RaisePostDataChangedEvent()
        OnRoleChanged(EventArgs.Empty)
    End Sub

    Protected Overridable Sub OnRoleChanged(e As EventArgs)
        RaiseEvent OnChange(Me, e)
    End Sub
End Class
