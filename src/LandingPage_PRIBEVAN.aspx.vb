' Builds a personalised landing page for the signed-in person. On the first request it hides every
' link panel, then runs database lookups keyed on the current person and login IDs, and reveals
' only the panels and links those lookups support. Attendance groups fill up to three
' take-attendance and edit-history link pairs. Group roles choose which file-manager folder the
' download link opens, and may add up to three leader-group links and the notification links.
' Security-group membership reveals the collection and group-registration panels.
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports iContact

Public Class LandingPage_PRIBEVAN
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The status label is cleared on every request, including postbacks, while link setup runs
    ''' only when the page is not a postback.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblStatus.Text = ""
        If Not IsPostBack Then
            InitLinks()
        End If
    End Sub


    ''' <summary>
    ''' Everything is hidden first and later steps only set Visible to True, so any panel no query
    ''' matches stays hidden.
    ''' </summary>
    Private Sub InitLinks()
        pnlTakeAtt.Visible = False
        TakeAtt1.Visible = False
        TakeAtt2.Visible = False
        TakeAtt3.Visible = False
        pnlEditHist.Visible = False
        EditHist1.Visible = False
        EditHist2.Visible = False
        EditHist3.Visible = False
        pnlDLCell.Visible = False
        pnlContactZP.Visible = False
        pnlMyCtc.Visible = False
        MyCtc1.Visible = False
        MyCtc2.Visible = False
        MyCtc3.Visible = False
        pnlViewRpts.Visible = False
        pnlContactDP.Visible = False
        pnlContactDJCL.Visible = False
        pnlNotification.Visible = False
        Notification1.Visible = False
        Notification2.Visible = False
        pnlCollection.Visible = False


        ' The person ID keys the attendance and role queries, while the security-group checks
        ' further down use the login ID instead.
        Dim intPersonID As Integer = GetCurrentPersonID()

        ' DISTINCT with ORDER BY DispOrder means the first three rows read are the first three
        ' groups in display order.
        Dim strSQL As String = "SELECT DISTINCT GroupID,GroupName,DispOrder FROM vwAttendanceTakers WHERE PersonID=" & intPersonID & " ORDER BY DispOrder"
        Dim dt As DataTable = Nothing
        Dim rowNum As Integer = 1
        ' The two attendance panels are shown only when ExecSQLDR returns a positive value;
        ' otherwise every TakeAtt and EditHist link stays hidden.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            pnlTakeAtt.Visible = True
            pnlEditHist.Visible = True

            For Each dr As DataRow In dt.Rows
                ' rowNum maps the nth row to the nth link pair. With five groups, rows 1–3 fill
                ' TakeAtt1–3 and EditHist1–3, and row 4 reaches Case Else and leaves the loop, so
                ' row 5 is never read.
                Select Case rowNum
                    Case 1
                        TakeAtt1.Visible = True
                        TakeAtt1.Text = NZStr(dr("GroupName"), "")
                        TakeAtt1.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"), 0)

                        EditHist1.Visible = True
                        EditHist1.Text = NZStr(dr("GroupName"), "")
                        ' The group name is passed through Uri.EscapeDataString, so "Youth & Kids"
                        ' becomes "Youth%20%26%20Kids" and cannot split the query string. The
                        ' attendance URL carries only the numeric ID, and TabKey is 4 here but 2
                        ' for the leader links.
                        EditHist1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" &
                                        NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))


                    Case 2
                        TakeAtt2.Visible = True
                        TakeAtt2.Text = NZStr(dr("GroupName"), "")
                        TakeAtt2.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"), 0)
                        EditHist2.Visible = True
                        EditHist2.Text = NZStr(dr("GroupName"), "")
                        EditHist2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" &
                                        NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))


                    Case 3
                        TakeAtt3.Visible = True
                        TakeAtt3.Text = NZStr(dr("GroupName"), "")
                        TakeAtt3.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"), 0)
                        EditHist3.Visible = True
                        EditHist3.Text = NZStr(dr("GroupName"), "")
                        EditHist3.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" &
                                        NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))

                    Case Else
                        Exit For
                End Select
                rowNum += 1
            Next
        End If

        ' Returns one row per group for this person where bit 4 or bit 8 of ConsolidatedBitMask is
        ' set, with GroupType in column 3 and the matching row count in Cnt.
        strSQL = "SELECT COUNT(*) AS Cnt, G.GroupID, G.GroupName, GroupType " &
                 "FROM vwCtcPRoles PR " &
                 "INNER JOIN tblCtcRoleGDA GDA ON PR.PersonID = GDA.PersonID " &
                 "INNER JOIN tblCtCGroups G ON GDA.GroupID = G.GroupID " &
                 "WHERE (ConsolidatedBitMask & 4 = 4 OR ConsolidatedBitMask & 8 = 8) AND PR.PersonID=" & intPersonID &
                 " GROUP BY G.GroupID, G.GroupName,GroupType"

        Dim dtRoles As DataTable = Nothing
        If ExecSQLDR(strSQL, dtRoles, 240, False, "") > 0 Then
            For Each dr As DataRow In dtRoles.Rows
                ' dr(3) is GroupType. Both branches show the \PRIBEVAN folder;
                ' only the Else branch also loads leader groups.
                If dr(3).ToString.Equals("Life Group") Then

                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\PRIBEVAN&Embed=1&BuildPath=1"
                Else
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\PRIBEVAN&Embed=1&BuildPath=1"
                    ' This runs once for every role row whose type is not "Life Group", reusing dt
                    ' and resetting rowNum. With several such rows, the same leader query refills
                    ' MyCtc1–3 each time with the same result.
                    strSQL = "SELECT DISTINCT GroupID,GroupName FROM vwGenesisLeaders WHERE PersonID=" & intPersonID
                    dt = Nothing
                    rowNum = 1
                    If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
                        pnlMyCtc.Visible = True

                        For Each dr2 As DataRow In dt.Rows
                            Select Case rowNum
                                Case 1
                                    MyCtc1.Visible = True
                                    MyCtc1.Text = NZStr(dr2("GroupName"), "")
                                    MyCtc1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" &
                                                 NZInt(dr2("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr2("GroupName"), ""))


                                Case 2
                                    MyCtc2.Visible = True
                                    MyCtc2.Text = NZStr(dr2("GroupName"), "")
                                    MyCtc2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" &
                                                 NZInt(dr2("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr2("GroupName"), ""))

                                Case 3
                                    MyCtc3.Visible = True
                                    MyCtc3.Text = NZStr(dr2("GroupName"), "")
                                    MyCtc3.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" &
                                                 NZInt(dr2("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr2("GroupName"), ""))

                                Case Else
                                    ' As above, only the first three leader groups get links, and
                                    ' a fourth row ends the loop.
                                    Exit For
                            End Select
                            rowNum += 1
                        Next
                    End If
                End If
            Next
            ' The notification links appear for anyone with at least one matching role row,
            ' whatever its group type.
            pnlNotification.Visible = True
            Notification1.Visible = True
            Notification2.Visible = True
        Else
            ' People with no such role get the \PRIBEVAN\Members folder instead.
            pnlDLCell.Visible = True
            DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\PRIBEVAN\Members&Embed=1&BuildPath=1"
        End If

        ' Counts this login's memberships in the 'Payment Coordinator' security group, and any
        ' count above zero reveals the collection panel.
        strSQL = "SELECT COUNT(*) FROM tblSecGroupPersons SGP INNER JOIN tblSecGroups SG ON SGP.SecGroupID = SG.SecGroupID WHERE SecGroupName = 'Payment Coordinator' AND LoginID = " & GetCurrentLoginID()


        If ExecSQLScalar(strSQL, 240, False, "") > 0 Then
            ' The query text is logged at info level only when a membership is found.
            ModuleLog("SELECT COUNT(*) FROM tblSecGroupPersons SGP INNER JOIN tblSecGroups SG ON SGP.SecGroupID = SG.SecGroupID WHERE SecGroupName = 'Payment Coordinator' AND LoginID = " & GetCurrentLoginID(), modLogging.SeverityLvl.InfoOnly, False, False)
            pnlCollection.Visible = True
        End If

        ' This is the same membership check for 'Finance Report', and a match reveals pnlGroupReg.
        strSQL = "SELECT COUNT(*) FROM tblSecGroupPersons SGP INNER JOIN tblSecGroups SG ON SGP.SecGroupID = SG.SecGroupID WHERE SecGroupName = 'Finance Report' AND LoginID = " & GetCurrentLoginID()


        If ExecSQLScalar(strSQL, 240, False, "") > 0 Then
            ModuleLog("SELECT COUNT(*) FROM tblSecGroupPersons SGP INNER JOIN tblSecGroups SG ON SGP.SecGroupID = SG.SecGroupID WHERE SecGroupName = 'Finance Report' AND LoginID = " & GetCurrentLoginID(), modLogging.SeverityLvl.InfoOnly, False, False)
            pnlGroupReg.Visible = True
        End If
    End Sub

End Class
