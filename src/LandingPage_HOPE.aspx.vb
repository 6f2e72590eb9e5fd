' Builds the landing page's menu of links. It hides every link panel, then shows only the panels
' that database queries say the current user qualifies for. Page_Load calls InitLinks on the first
' load only, so a postback just clears the status label. InitLinks runs three checks in order,
' using the person ID and the login ID. Attendance-taker groups fill up to three Take Attendance
' and Edit History slots. Group role rows control the cell download link, the leader group slots,
' notifications and event registration. A count of facilities tied to the login's security groups
' controls the facility booking links.
Imports System.Data.SqlClient
Imports IGWebAppSecure
Imports System.Web
Public Class LandingPage_HOPE
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The status label is cleared on every request, postbacks included, before anything else
        ' runs.
        lblStatus.Text = ""
        If Not Page.IsPostBack Then
            InitLinks()
        End If
    End Sub

    Private Sub InitLinks()
        Dim dtTmp As DataTable, iSlot As Integer
        Dim dtTmp2 As DataTable
        Dim drTmp As DataRow, drTmp2 As DataRow, drTmp3 As DataRow

        ' Every panel and slot starts hidden, so the queries below only switch on what applies;
        ' anything no query turns on stays hidden.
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
        pnlFacBooking.Visible = False
        FacBookingForm.Visible = False
        FacBookingLink.Visible = False

        pnlEvtReg.Visible = False

        ' The person ID drives the attendance and role queries, while the login ID is used only by
        ' the facility booking query.
        Dim iCurUserPID As Integer = iContact.iContact.GetCurrentPersonID
        Dim iCurLoginID As Integer = Main.GetCurrentLoginID

        Dim sSQL As String

        '01 - Controls access to Take Attendance and Edit History and also shows list of small groups leader is managing
        sSQL = "SELECT DISTINCT GroupID,GroupName,DispOrder FROM vwAttendanceTakers WHERE PersonID=" & iCurUserPID & " ORDER BY DispOrder"
        dtTmp = Nothing
        ' iSlot is the 1-based slot: the first three groups in DispOrder fill slots 1 to 3, and a
        ' fourth row leaves the loop.
        iSlot = 1
        ' A result above zero is taken to mean rows were loaded into dtTmp; otherwise both the
        ' attendance and history panels stay hidden.
        If ExecSQLDR(sSQL, dtTmp, 240, False, "") > 0 Then
            pnlTakeAtt.Visible = True
            pnlEditHist.Visible = True
            For Each drTmp In dtTmp.Rows
                Select Case iSlot
                    Case 1
                        TakeAtt1.Visible = True
                        TakeAtt1.Text = NZStr(drTmp("GroupName"), "")
                        ' The attendance link carries the group ID and the current person ID;
                        ' NZInt turns a null GroupID into 0.
                        TakeAtt1.URL = "../EventAttendance/Attendance01.aspx?GID=" & NZInt(drTmp("GroupID"), 0) & "&PID=" & iCurUserPID
                        EditHist1.Visible = True
                        EditHist1.Text = NZStr(drTmp("GroupName"), "")
                        ' The group name is escaped with Uri.EscapeDataString so that a name such
                        ' as "Men & Women" becomes "Men%20%26%20Women" and cannot split the query
                        ' string.
                        EditHist1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(drTmp("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(drTmp("GroupName"), ""))

                    Case 2
                        TakeAtt2.Visible = True
                        TakeAtt2.Text = NZStr(drTmp("GroupName"), "")
                        TakeAtt2.URL = "../EventAttendance/Attendance01.aspx?GID=" & NZInt(drTmp("GroupID"), 0) & "&PID=" & iCurUserPID
                        EditHist2.Visible = True
                        EditHist2.Text = NZStr(drTmp("GroupName"), "")
                        EditHist2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(drTmp("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(drTmp("GroupName"), ""))

                    Case 3
                        TakeAtt3.Visible = True
                        TakeAtt3.Text = NZStr(drTmp("GroupName"), "")
                        TakeAtt3.URL = "../EventAttendance/Attendance01.aspx?GID=" & NZInt(drTmp("GroupID"), 0) & "&PID=" & iCurUserPID
                        EditHist3.Visible = True
                        EditHist3.Text = NZStr(drTmp("GroupName"), "")
                        EditHist3.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(drTmp("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(drTmp("GroupName"), ""))

                    Case Else
                        ' Exit For runs before iSlot is incremented, so with five groups only the
                        ' first three in DispOrder get links and the rest are dropped.
                        Exit For
                End Select
                iSlot += 1
            Next
        Else
        End If

        '03-A - Controls access to My Cell link and Download Cell Page
        sSQL = "SELECT COUNT(*) AS Cnt, GroupType " &
"FROM vwCtcPRoles PR INNER JOIN tblCtcRoleGDA GDA ON PR.PersonID = GDA.PersonID INNER JOIN tblCtCGroups G ON GDA.GroupID = G.GroupID" &
" WHERE (ConsolidatedBitMask & 4 = 4 OR ConsolidatedBitMask & 8 = 8) AND PR.PersonID=" & iCurUserPID &
" GROUP BY GroupType"

        dtTmp2 = Nothing
        ' Role rows are grouped by GroupType and kept when ConsolidatedBitMask has bit 4 or bit 8
        ' set; a mask of 12 passes (12 & 4 = 4) and a mask of 1 does not. Each row is (Cnt,
        ' GroupType).
        If ExecSQLDR(sSQL, dtTmp2, 240, False, "") > 0 Then
            For Each drTmp2 In dtTmp2.Rows
                ' Column 1 is read by position, so it relies on GroupType staying second in the
                ' SELECT list.
                If drTmp2(1).ToString.Equals("Life Group") Then
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\HOPE&BuildPath=1"
                Else

                    ' Both branches set the same download link, so the group type only decides
                    ' whether the leader group lookup below runs.
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\HOPE&BuildPath=1"

                    ' Runs once for each type other than "Life Group"; iSlot is reset each time, so
                    ' repeats rewrite the same three slots.
                    sSQL = "SELECT DISTINCT GroupID,GroupName FROM vwGenesisLeaders WHERE PersonID=" & iCurUserPID

                    dtTmp = Nothing
                    iSlot = 1
                    ' These slots are filled the same way as the attendance slots, but this query
                    ' has no ORDER BY, so which three groups appear depends on the order the rows
                    ' come back.
                    If ExecSQLDR(sSQL, dtTmp, 240, False, "") > 0 Then
                        pnlMyCtc.Visible = True
                        For Each drTmp3 In dtTmp.Rows
                            Select Case iSlot
                                Case 1
                                    MyCtc1.Visible = True
                                    MyCtc1.Text = NZStr(drTmp3("GroupName"), "")
                                    ' Unlike the Edit History links, these URLs carry no TabKey.
                                    MyCtc1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabParam=" & NZInt(drTmp3("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(drTmp3("GroupName"), ""))
                                Case 2
                                    MyCtc2.Visible = True
                                    MyCtc2.Text = NZStr(drTmp3("GroupName"), "")
                                    MyCtc2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabParam=" & NZInt(drTmp3("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(drTmp3("GroupName"), ""))
                                Case 3
                                    MyCtc3.Visible = True
                                    MyCtc3.Text = NZStr(drTmp3("GroupName"), "")
                                    MyCtc3.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabParam=" & NZInt(drTmp3("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(drTmp3("GroupName"), ""))
                                Case Else
                                    Exit For
                            End Select
                            iSlot += 1
                        Next
                    Else
                    End If
                End If
            Next
            ' Notifications and event registration are shown whenever the role query returns rows,
            ' whatever their group type.
            pnlNotification.Visible = True
            Notification1.Visible = True
            Notification2.Visible = True

            pnlEvtReg.Visible = True
        Else
            ' With no matching role rows the download link is still shown, so it appears whether
            ' or not the person holds such a role.
            pnlDLCell.Visible = True
            DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\HOPE&BuildPath=1"
        End If

        '04 - Controls access to the Facility Booking links
        sSQL = "SELECT COUNT(*) FROM tblSecGroupPersons P LEFT JOIN tblSecGroups G ON P.SecGroupID=G.SecGroupID" &
                " INNER JOIN (	SELECT Target,AdminTarget FROM tblFAFacilities ) F ON " &
                "(F.Target LIKE '%{'+ G.SecGroupName + '}%' OR F.AdminTarget LIKE '%{'+ G.SecGroupName + '}%') " &
                "WHERE P.LoginID=" & iCurLoginID
        ' The count covers facilities whose Target or AdminTarget contains one of the login's
        ' security group names in braces; for example, group "Staff" matches a Target of
        ' "{Staff}{Admins}". A null result becomes 0 through NZInt, which leaves the booking links
        ' hidden.
        If NZInt(ExecSQLScalar(sSQL, 240, False, ""), 0) > 0 Then
            pnlFacBooking.Visible = True
            FacBookingLink.Visible = True
            FacBookingForm.Visible = True
        Else
        End If

    End Sub

End Class
