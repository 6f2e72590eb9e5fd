' Builds a landing page of links for the current person, showing only the sections their group
' records allow. On the first request, InitLinks hides every panel and link slot. It then runs up
' to three queries keyed on the person's ID, each read through ExecSQLDR. Found groups fill fixed
' slots of three, so extra groups get no link. The download-folder link points to the wider folder
' when leader rows exist and to the Discipleship subfolder otherwise.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Class LandingPage_SOLNEZO
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The status label is cleared on every load, postbacks included, so a message only lasts
        ' for the request that set it.
        lblStatus.Text = ""
        ' Links are built only on the first request; postbacks do not query again.
        If Not IsPostBack Then
            InitLinks()
        End If
    End Sub

    Private Sub InitLinks()
        Dim sSQL As String
        Dim dt As DataTable
        Dim cnt As Integer
        Dim dr As DataRow
        Dim PersonID As Integer

        ' Everything starts hidden so that only panels and slots filled by the queries below
        ' appear; a person with no matching rows sees none of these sections.
        pnlTakeAtt.Visible = False
        TakeAtt1.Visible = False
        TakeAtt2.Visible = False
        TakeAtt3.Visible = False

        pnlEditHist.Visible = False
        EditHist1.Visible = False
        EditHist2.Visible = False
        EditHist3.Visible = False

        pnlDLCell.Visible = False

        pnlMyCtc.Visible = False
        MyCtc1.Visible = False
        MyCtc2.Visible = False
        MyCtc3.Visible = False

        ' Each query below filters on this ID, which is concatenated directly into the SQL text.
        PersonID = iContact.iContact.GetCurrentPersonID

        'Any access to take attendance, edit attendance history or take class attendence ?

        'Any groups available to take attendance in ? 
        sSQL = "SELECT DISTINCT GroupID,GroupName,DispOrder FROM vwAttendanceTakers WHERE PersonID=" & PersonID & " ORDER BY DispOrder"
        ' dt and cnt are reset here because the same variables are reused for the leader-group
        ' list further down.
        dt = Nothing
        cnt = 1

        ' Both panels depend on the same result, because each group gets a take-attendance link
        ' and an edit-history link together.
        If ExecSQLDR(sSQL, dt) > 0 Then
            pnlTakeAtt.Visible = True
            pnlEditHist.Visible = True
            For Each dr In dt.Rows
                ' cnt picks the slot. With groups A, B, C and D in DispOrder, A to C fill slots 1
                ' to 3, and D reaches Case Else with cnt = 4 and ends the loop.
                Select Case cnt
                    Case 1
                        TakeAtt1.Visible = True
                        TakeAtt1.Text = NZStr(dr("GroupName"))
                        TakeAtt1.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"))
                        EditHist1.Visible = True
                        EditHist1.Text = NZStr(dr("GroupName"))
                        ' Group names are escaped with Uri.EscapeDataString so names containing
                        ' spaces or ampersands do not break the query string. This link adds
                        ' TabKey=4, unlike the MyCtc links.
                        EditHist1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(dr("GroupID")) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName")))
                    Case 2
                        TakeAtt2.Visible = True
                        TakeAtt2.Text = NZStr(dr("GroupName"))
                        TakeAtt2.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"))
                        EditHist2.Visible = True
                        EditHist2.Text = NZStr(dr("GroupName"))
                        EditHist2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(dr("GroupID")) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName")))
                    Case 3
                        TakeAtt3.Visible = True
                        TakeAtt3.Text = NZStr(dr("GroupName"))
                        TakeAtt3.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"))
                        EditHist3.Visible = True
                        EditHist3.Text = NZStr(dr("GroupName"))
                        EditHist3.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(dr("GroupID")) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName")))
                    Case Else
                        Exit For
                End Select
                cnt += 1
            Next
        End If

        ' This counts, per GroupType, the groups where the person's role row has either of the two
        ' tested bits set in ConsolidatedBitMask. Any row at all marks them as leading something.
        sSQL = "SELECT COUNT(*) AS Cnt, GroupType FROM vwCtcPRoles PR INNER JOIN tblCtcRoleGDA GDA ON PR.PersonID = GDA.PersonID INNER JOIN tblCtCGroups G ON GDA.GroupID = G.GroupID WHERE (ConsolidatedBitMask & 4 = 4 OR ConsolidatedBitMask & 8 = 8) AND PR.PersonID=" & PersonID & " GROUP BY GroupType"

        Dim dtType As DataTable = Nothing
        Dim drType As DataRow

        'check group types the person is leading
        If ExecSQLDR(sSQL, dtType) > 0 Then

            For Each drType In dtType.Rows
                ' Column 1 is GroupType, read by its position in the SELECT list.
                If drType(1).ToString.Equals("Courses") Then
                    ' check group types the person is in, Ctc-My to have personal groups
                    ' not for courses
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/viewFolder.aspx?RootID=1&Path=\SOLNEZO&Embed=1"
                Else
                    ' if the person is leading a class
                    ' give access to cell group materials
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/viewFolder.aspx?RootID=1&Path=\SOLNEZO&Embed=1"

                    'Any Ctc-My groups for this person ? person should be able to see all of their contacts
                    ' just the leaders for cell groups not for courses
                    ' this will therefore not be run for people in courses

                    sSQL = "SELECT DISTINCT GroupID,GroupName FROM vwGenesisLeaders WHERE PersonID=" & PersonID
                    ' This branch runs once for each non-Courses type row, so several such types
                    ' repeat the same query and overwrite the same three slots with the same data.
                    dt = Nothing
                    cnt = 1

                    If ExecSQLDR(sSQL, dt) > 0 Then
                        pnlMyCtc.Visible = True
                        For Each dr In dt.Rows
                            Select Case cnt
                                Case 1
                                    MyCtc1.Visible = True
                                    MyCtc1.Text = NZStr(dr("GroupName"))
                                    ' Unlike the edit-history links, these URLs carry no TabKey
                                    ' parameter.
                                    MyCtc1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabParam=" & NZInt(dr("GroupID")) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName")))
                                Case 2
                                    MyCtc2.Visible = True
                                    MyCtc2.Text = NZStr(dr("GroupName"))
                                    MyCtc2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabParam=" & NZInt(dr("GroupID")) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName")))
                                Case 3
                                    MyCtc3.Visible = True
                                    MyCtc3.Text = NZStr(dr("GroupName"))
                                    MyCtc3.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabParam=" & NZInt(dr("GroupID")) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName")))
                                Case Else
                                    Exit For
                            End Select
                            cnt += 1
                        Next

                    End If
                End If
            Next
        Else
            ' if person is not leading any classs
            ' currently allow this person access to ALL departments in the discipleship folder
            ' in iFM
            pnlDLCell.Visible = True
            ' Reached only when no leader rows came back; leaders get the wider \SOLNEZO folder
            ' above.
            DLCell.NavigateUrl = "../iFM/viewFolder.aspx?RootID=1&Path=\SOLNEZO\Discipleship&Embed=1"
        End If


    End Sub

End Class
