' Builds a landing page whose link panels depend on the current person's group roles. On the first
' load only, InitLinks hides every panel and link, then reveals them as queries keyed on the
' person ID return rows. Attendance groups fill up to three pairs of take-attendance and
' edit-history links. A count of roles grouped by group type picks the folder link, and any type
' other than "Life Group" also adds up to three contact links. Postbacks only clear the status
' label and do not rerun the queries.
Imports System.Configuration
Imports System.Web.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Net.Mail
Imports System.IO

Partial Public Class LandingPage_SYTEVIO
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Cleared on every request, including postbacks, so a status message shows only for the
        ' request that sets it.
        lblStatus.Text = ""

        ' The links are queried and built once, on the first request, not on each postback.
        If Not IsPostBack Then
            'initialize links for session user
            InitLinks()
        End If
    End Sub
    Private Sub InitLinks()
        ' Everything starts hidden, so only the sections backed by returned rows end up visible.
        pnlTakeAtt.Visible = False
        TakeAtt1.Visible = False
        TakeAtt2.Visible = False
        TakeAtt3.Visible = False
        pnlEditHist.Visible = False
        EditHist1.Visible = False
        EditHist2.Visible = False
        EditHist3.Visible = False
        pnlDLCell.Visible = False 'downlines - connections
        pnlMyCtc.Visible = False
        MyCtc1.Visible = False
        MyCtc2.Visible = False
        MyCtc3.Visible = False
        pnlNotification.Visible = False
        Notification1.Visible = False
        Notification2.Visible = False

        Dim PersonID As Integer = iContact.iContact.GetCurrentPersonID
        'take att link
        Dim sSQL As String = "SELECT DISTINCT GroupID,GroupName,DispOrder FROM vwAttendanceTakers WHERE PersonID=" & PersonID & " ORDER BY DispOrder"
        Dim dt As DataTable = Nothing
        ' i is a 1-based slot counter. It is reused for the contact links further down.
        Dim i As Integer = 1
        Dim dr As DataRow
        Dim drCtc As DataRow
        ' A positive return is treated as rows loaded into dt. Both panels open together because
        ' each group gets both a take-attendance link and an edit-history link.
        If modData.ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            pnlTakeAtt.Visible = True
            pnlEditHist.Visible = True
            For Each dr In dt.Rows
                ' Rows fill the slots in DispOrder. For example, with four groups, rows 1 to 3
                ' fill slots 1 to 3, and the fourth hits Case Else, which ends the loop.
                Select Case i
                    Case 1
                        TakeAtt1.Visible = True
                        TakeAtt1.Text = NZStr(dr.Item("GroupName"), "")
                        TakeAtt1.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr.Item("GroupID"), 0)
                        EditHist1.Visible = True
                        EditHist1.Text = NZStr(dr.Item("GroupName"), "")
                        EditHist1.URL = "../iContact/Groups/GroupTabs1.aspx?Key=4&GroupID=" & NZInt(dr.Item("GroupID"), 0)
                    Case 2
                        TakeAtt2.Visible = True
                        TakeAtt2.Text = NZStr(dr.Item("GroupName"), "")
                        TakeAtt2.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr.Item("GroupID"), 0)
                        EditHist2.Visible = True
                        EditHist2.Text = NZStr(dr.Item("GroupName"), "")
                        EditHist2.URL = "../iContact/Groups/GroupTabs1.aspx?Key=4&GroupID=" & NZInt(dr.Item("GroupID"), 0)
                    Case 3
                        TakeAtt3.Visible = True
                        TakeAtt3.Text = NZStr(dr.Item("GroupName"), "")
                        TakeAtt3.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr.Item("GroupID"), 0)
                        EditHist3.Visible = True
                        EditHist3.Text = NZStr(dr.Item("GroupName"), "")
                        EditHist3.URL = "../iContact/Groups/GroupTabs1.aspx?Key=4&GroupID=" & NZInt(dr.Item("GroupID"), 0)
                    Case Else
                        Exit For
                End Select
                i += 1
            Next
        End If

        ' Counts the person's roles whose ConsolidatedBitMask has bit 4 or bit 8 set, giving one
        ' row per GroupType. GroupType is the second column, which is read by position below.
        sSQL = "SELECT COUNT(*) AS Cnt, GroupType FROM vwCtcPRoles PR INNER JOIN tblCtcRoleGDA GDA ON PR.PersonID = GDA.PersonID INNER JOIN tblCtCGroups G ON GDA.GroupID = G.GroupID WHERE (ConsolidatedBitMask & 4 = 4 OR ConsolidatedBitMask & 8 = 8) AND PR.PersonID=" & PersonID & _
               " GROUP BY GroupType"
        Dim dt2 As DataTable = Nothing
        If modData.ExecSQLDR(sSQL, dt2, 240, False, "") > 0 Then
            For Each dr In dt2.Rows
                ' Only an exact "Life Group" match takes this branch. Both branches set the same
                ' folder URL, so only the Else branch differs, by adding contact links.
                If dr.Item(1).ToString.Equals("Life Group") Then
                    'mygroup link
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/viewFolder.aspx?RootID=1&Path=\SYTEVIO&Embed=1"
                Else
                    'downlines
                    'gLogin usually goes to folder - setting view url here
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/viewFolder.aspx?RootID=1&Path=\SYTEVIO&Embed=1"
                    'my contacts links NOT ADDING if in MylifeGRoup
                    sSQL = "SELECT DISTINCT GroupID,GroupName FROM vwGenesisLeaders WHERE PersonID=" & PersonID
                    ' dt and i are reset so the contact slots start at 1. When several non-Life
                    ' Group types come back, this query runs once per such row and rewrites the
                    ' same three links each time.
                    dt = Nothing
                    i = 1
                    If modData.ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
                        pnlMyCtc.Visible = True
                        For Each drCtc In dt.Rows
                            Select Case i
                                Case 1
                                    MyCtc1.Visible = True
                                    MyCtc1.Text = NZStr(drCtc.Item("GroupName"), "")
                                    MyCtc1.URL = "../iContact/Groups/GroupTabs1.aspx?Key=2&GroupID=" & NZInt(drCtc.Item("GroupID"), 0)

                                Case 2
                                    MyCtc2.Visible = True
                                    MyCtc2.Text = NZStr(drCtc.Item("GroupName"), "")
                                    MyCtc2.URL = "../iContact/Groups/GroupTabs1.aspx?Key=2&GroupID=" & NZInt(drCtc.Item("GroupID"), 0)

                                Case 3
                                    MyCtc3.Visible = True
                                    MyCtc3.Text = NZStr(drCtc.Item("GroupName"), "")
                                    MyCtc3.URL = "../iContact/Groups/GroupTabs1.aspx?Key=2&GroupID=" & NZInt(drCtc.Item("GroupID"), 0)

                                Case Else
                                    Exit For
                            End Select
                            i += 1
                        Next
                    End If
                End If
            Next
            ' Notifications show whenever at least one role row exists, whatever its group type.
            pnlNotification.Visible = True
            Notification1.Visible = True
            Notification2.Visible = True
        Else
            ' sets the link for members that are only members - no my life group - sets only the GFolder path
            pnlDLCell.Visible = True
            DLCell.NavigateUrl = "../iFM/viewFolder.aspx?RootID=1&Path=\SYTEVIO\Members&Embed=1"
        End If

      
    End Sub
End Class
