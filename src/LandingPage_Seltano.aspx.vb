' On the first request, the page hides every link panel and link, then shows them according to
' which groups the current person appears in across three database views. Attendance-taker groups
' fill up to three pairs of take-attendance and edit-history links, a cell-leader match shows one
' panel, and leader groups fill up to three contact links. Postbacks skip this rebuild.
Imports iContact.iContact
Imports System.Data.SqlClient
Imports GenCode01

Public Class LandingPage_Seltano
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The status label is cleared on every load, postbacks included, so a message from an
        ' earlier request does not carry over.
        lblStatus.Text = ""
        If Not IsPostBack Then
            InitLinks()
        End If
    End Sub

    Private Sub InitLinks()
        ' Everything starts hidden, so only the panels and links that a query below matches end up
        ' visible.
        pnlTakeAtt.Visible = False
        TakeAtt1.Visible = False
        TakeAtt2.Visible = False
        TakeAtt3.Visible = False
        pnlEditHist.Visible = False
        EditHist1.Visible = False
        EditHist2.Visible = False
        EditHist3.Visible = False
        pnlDL5E.Visible = False
        pnlContactZP.Visible = False
        pnlMyCtc.Visible = False
        MyCtc1.Visible = False
        MyCtc2.Visible = False
        MyCtc3.Visible = False
        pnlViewRpts.Visible = False
        pnlContactDP.Visible = False
        pnlContactDJCL.Visible = False

        Dim intPersonID As Integer = GetCurrentPersonID()

        ' Rows come back sorted by DispOrder, so the group with the lowest DispOrder fills the
        ' first slot.
        Dim strSQL As String = "SELECT DISTINCT GroupID,GroupName,DispOrder FROM vwAttendanceTakers WHERE PersonID=" & intPersonID & " ORDER BY DispOrder"
        Dim dt As DataTable = Nothing
        ' c is a 1-based slot counter. For example, with four matching groups, slots 1 to 3 are
        ' filled and the fourth row reaches Case Else.
        Dim c As Integer = 1
        ' Both attendance panels are shown only when the call returns a positive value; otherwise
        ' they and all six links stay hidden.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            pnlTakeAtt.Visible = True
            pnlEditHist.Visible = True
            For Each dr As DataRow In dt.Rows
                Select Case c
                    Case 1
                        TakeAtt1.Visible = True
                        TakeAtt1.Text = NZStr(dr("GroupName"), "")
                        TakeAtt1.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"), 0)
                        EditHist1.Visible = True
                        EditHist1.Text = NZStr(dr("GroupName"), "")
                        ' The edit-history link opens tab 4 of the group tabs page. The escaped
                        ' title keeps a name such as "A & B" (sent as A%20%26%20B) from splitting
                        ' the query string.
                        EditHist1.URL = "../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))
                    Case 2
                        TakeAtt2.Visible = True
                        TakeAtt2.Text = NZStr(dr("GroupName"), "")
                        TakeAtt2.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"), 0)
                        EditHist2.Visible = True
                        EditHist2.Text = NZStr(dr("GroupName"), "")
                        EditHist2.URL = "../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))
                    Case 3
                        TakeAtt3.Visible = True
                        TakeAtt3.Text = NZStr(dr("GroupName"), "")
                        TakeAtt3.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(dr("GroupID"), 0)
                        EditHist3.Visible = True
                        EditHist3.Text = NZStr(dr("GroupName"), "")
                        EditHist3.URL = "../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))
                    Case Else
                        ' Rows beyond the third have no control, so the loop stops instead of
                        ' reading them.
                        Exit For
                End Select
                c = c + 1
            Next
        End If
        strSQL = "SELECT TOP 1 GroupID FROM vwGenesisCellLeaders WHERE PersonID=" & intPersonID
        ' Only a positive group ID reveals the panel. The ID itself is not used for any link.
        Dim intGroupID As Integer = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
        If intGroupID > 0 Then
            pnlDL5E.Visible = True
        End If
        ' This query has no ORDER BY, so which leader group lands in which slot follows the order
        ' the view returns.
        strSQL = "SELECT DISTINCT GroupID,GroupName FROM vwGenesisLeaders WHERE PersonID=" & intPersonID
        dt = Nothing
        c = 1
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            pnlMyCtc.Visible = True
            MyCtc1.Visible = False
            MyCtc2.Visible = False
            MyCtc3.Visible = False
            For Each dr As DataRow In dt.Rows
                Select Case c
                    Case 1
                        MyCtc1.Visible = True
                        MyCtc1.Text = NZStr(dr("GroupName"), "")
                        ' The contact links point to the same tabs page as the edit-history links
                        ' but open tab 2 instead of tab 4.
                        MyCtc1.URL = "../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" & NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))
                    Case 2
                        MyCtc2.Visible = True
                        MyCtc2.Text = NZStr(dr("GroupName"), "")
                        MyCtc2.URL = "../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" & NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))
                    Case 3
                        MyCtc3.Visible = True
                        MyCtc3.Text = NZStr(dr("GroupName"), "")
                        MyCtc3.URL = "../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" & NZInt(dr("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(dr("GroupName"), ""))
                    Case Else
                        ' As above, only three leader groups can be shown; any further rows are
                        ' ignored.
                        Exit For
                End Select
                c = c + 1
            Next
        End If
    End Sub

End Class
