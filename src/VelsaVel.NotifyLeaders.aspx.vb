' Lets the signed-in person email the leaders above a group they lead, with the group chosen by
' the Type and GroupID query values. On first load the page checks that the person leads that
' group, then fills To with the parent group's leader emails and Cc with the group's own leader
' emails. On send, recipients are looked up again from the database, the subject and message are
' checked, and the mail goes out through iContact using the default sender settings. The status
' label is cleared on every request and then shows any error or success.
Imports VelsaVel.modData
Imports VelsaVel.modLogging
Imports VelsaVel.modSupport
Imports IGWebAppSecure.Main
Imports iContact.iContact

Public Class NotifyLeaders
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These fields are set in Page_Load on every request, postbacks included, so SendEmail can use
    ''' them.
    ''' </summary>
    Private PersonID As Integer
    Private NotifyType As String
    Private GroupID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing Type becomes "", which falls to Case Else in both Select blocks; a missing
        ' GroupID becomes 0.
        NotifyType = NZStr(Request.QueryString.Item("Type"), "")
        GroupID = NZInt(Request.QueryString.Item("GroupID"), 0)
        PersonID = GetCurrentPersonID()
        Me.lblStatus.Text = ""
        ' The page is filled only on first load, so the subject and message the user typed survive
        ' the send postback.
        If Me.Page.IsPostBack = False Then
            PopulatePage()
        End If
    End Sub

    Private Sub PopulatePage()
        On Error GoTo ErrHandler
        Dim cellGroupID As Integer
        Dim zoneGroupID As Integer

        Me.txtSubject.Text = "Message to " & NotifyType & " from " & GetCurrentDispName()

        ' Type is uppercased first, so "zp" matches the same way as "ZP".
        Select Case UCase(NotifyType)
            Case "ZP"
                cellGroupID = GetLeaderGroupID()

                If cellGroupID > 0 Then
                    Me.txtTo.Text = GetParentLeaderEmails(cellGroupID)
                    Me.txtCc.Text = GetGroupLeaderEmails(cellGroupID)
                Else
                    Me.lblStatus.Text = "Error loading ZP's contact details - please check with support."
                End If

            Case "DP"
                zoneGroupID = GetLeaderGroupID()

                If zoneGroupID > 0 Then
                    Me.txtTo.Text = GetParentLeaderEmails(zoneGroupID)
                    Me.txtCc.Text = GetGroupLeaderEmails(zoneGroupID)
                Else
                    Me.lblStatus.Text = "Error loading DP's contact details - please check with support."
                End If

            ' DJCL fills nothing and leaves the send button enabled; a later send finds no leader
            ' group and stops with the contact error.
            Case "DJCL"

            Case Else
                Me.lblStatus.Text = "Cannot locate appropriate contact to send to - please check with support."
                ' This disables sending for an unknown Type; the ZP and DP failure branches leave
                ' the button enabled.
                Me.cfmSendEmail.Enabled = False

        End Select

        Exit Sub
' Any runtime error is logged at urgent severity, and the page keeps whatever it had filled so
' far.
ErrHandler:
        ModuleLog("VelsaVel.NotifyLeaders.aspx PopulatePage() Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotifyUrgent, False, False)
    End Sub

    ''' <summary>
    ''' Returns GroupID only if the current person appears with that group in the view chosen by
    ''' Type; otherwise it returns 0.
    ''' </summary>
    Private Function GetLeaderGroupID() As Integer
        Dim TSQL As String
        Select Case UCase(NotifyType)
            Case "ZP"
                TSQL = "SELECT TOP 1 GroupID FROM vwGenesisCellLeaders WHERE PersonID=" & PersonID & " AND GroupID=" & GroupID
            Case "DP"
                TSQL = "SELECT TOP 1 GroupID FROM vwGenesisZoneLeaders WHERE PersonID=" & PersonID & " AND GroupID=" & GroupID
            Case Else
                Return 0
        End Select
        ' A lookup with no row gives null, and NZInt turns that into 0.
        Return NZInt(ExecSQLScalar(TSQL, 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' Builds a comma-separated list with COALESCE. The first row gives "a@x", and the second makes
    ''' it "a@x,b@y". Only parents linked with Matrix=1 are included, only roles whose mask has bit
    ''' 4 set (5 qualifies, 2 does not), and only non-empty Email1 values. No match gives "".
    ''' </summary>
    Private Function GetParentLeaderEmails(ByVal childGroupID As Integer) As String
        Dim TSQL As String = "DECLARE @Result nvarchar(MAX); " & _
        "SELECT @Result=COALESCE(@Result+',','')+PR.Email1 " & _
        "FROM tblCtcGroupsLayout GL " & _
        "INNER JOIN tblCtcGroupRoles GR ON GL.ParentGroupID=GR.GroupID " & _
        "INNER JOIN tblCtcRoleTags RT ON GR.TagName=RT.TagName " & _
        "INNER JOIN vwCtcPRoles PR ON PR.RoleID=RT.RoleID " & _
        "WHERE GL.ChildGroupID=" & childGroupID & " AND GL.Matrix=1 AND GR.GroupRoleBitMask & 4 = 4 AND LEN(PR.Email1) > 0; " & _
        "SELECT @Result;"
        Return NZStr(ExecSQLScalar(TSQL, 240, False, ""), "")
    End Function

    ''' <summary>
    ''' Uses the same concatenation and filters as GetParentLeaderEmails, but for roles on the group
    ''' itself rather than its parents.
    ''' </summary>
    Private Function GetGroupLeaderEmails(ByVal leaderGroupID As Integer) As String
        Dim TSQL As String = "DECLARE @Result nvarchar(MAX); " & _
        "SELECT @Result=COALESCE(@Result+',','')+PR.Email1 " & _
        "FROM tblCtcGroupRoles GR " & _
        "INNER JOIN tblCtcRoleTags RT ON GR.TagName=RT.TagName " & _
        "INNER JOIN vwCtcPRoles PR ON PR.RoleID=RT.RoleID " & _
        "WHERE GR.GroupID=" & leaderGroupID & " AND GR.GroupRoleBitMask & 4 = 4 AND LEN(PR.Email1) > 0; " & _
        "SELECT @Result;"
        Return NZStr(ExecSQLScalar(TSQL, 240, False, ""), "")
    End Function

    Protected Sub cfmSendEmail_Click(sender As Object, e As EventArgs) Handles cfmSendEmail.Click
        SendEmail()
    End Sub

    Private Sub SendEmail()
        Me.lblStatus.Text = ""
        ' Recipients are looked up again at send time, so any edits to the To and Cc boxes are
        ' overwritten.
        Dim leaderGroupID As Integer = GetLeaderGroupID()
        If leaderGroupID > 0 Then
            Me.txtTo.Text = GetParentLeaderEmails(leaderGroupID)
            Me.txtCc.Text = GetGroupLeaderEmails(leaderGroupID)
        Else
            Me.txtTo.Text = ""
            Me.txtCc.Text = ""
        End If
        If Len(Me.txtTo.Text) <= 0 Then
            Me.lblStatus.Text = "Cannot locate appropriate contact to send to - please check with support."
            Exit Sub
        End If
        If Len(Trim(Me.txtSubject.Text)) <= 0 Then
            Me.lblStatus.Text = "Please specify a subject before sending."
            Exit Sub
        End If
        If Len(Trim(Me.txtMsg.Text)) <= 0 Then
            Me.lblStatus.Text = "Please specify a message before sending."
            Exit Sub
        End If
        Dim DefaultFromAddr As String = iContact.iContact.GetDefaultEmailSettings().DefaultFromAddress
        Dim DefaultFromName As String = iContact.iContact.GetDefaultEmailSettings().DefaultFromName
        ' Falls back to a fixed address when no default sender address is configured.
        If Len(Trim(DefaultFromAddr)) = 0 Then DefaultFromAddr = "support@zenmeria.com.sg"
        Dim subject As String = Me.txtSubject.Text
        Dim msg As String = Me.txtMsg.Text
        ' The sender is passed as a single "address|name" string.
        Dim senderDetails As String = DefaultFromAddr & "|" & DefaultFromName
        ' "Email sent!" appears only when SendEmail5 returns True and the status label is still
        ' empty after the call.
        If iContact.iContact.SendEmail5(subject, msg, senderDetails, Me.txtTo.Text, Me.txtCc.Text, "", iContact.iContact.GetCurrentRoleID(iContact.iContactPickerTextBox.PickerType.Contact), Me.lblStatus.Text) AndAlso Len(Me.lblStatus.Text) = 0 Then
            Me.lblStatus.Text = "Email sent!"
        End If

    End Sub

End Class
