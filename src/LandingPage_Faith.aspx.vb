' Builds the link panels on the landing page for the signed-in person. Page_Load clears the status
' label on every request but calls InitLinks only when the request is not a postback. InitLinks
' gets the current person's ID once and runs three queries in turn. Attendance groups fill up to
' two take-attendance links. A role count chooses which file-manager folder the download link
' opens. Leader groups fill up to two group links.
Option Explicit On
Public Class LandingPage_Faith
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '' Reset Status
        lblStatus.Text = ""

        '' Load links only if this is the first time the page is loaded
        If Not IsPostBack Then
            '' Load links
            InitLinks()
        End If
    End Sub


    Private Sub InitLinks()
        Dim Ctr As Integer
        Dim CurrID As Integer = iContact.iContact.GetCurrentPersonID()

        Dim SQLStmt As String
        SQLStmt = "SELECT DISTINCT GroupID,GroupName,DispOrder " & _
                  "FROM vwAttendanceTakers " & _
                  "WHERE PersonID=" & CurrID & " " & _
                  "ORDER BY DispOrder"

        '' Execute query
        Dim DT As DataTable = Nothing

        '' Reset counter
        Ctr = 1

        ' At most the first two rows, in DispOrder, become links, so any further groups are not
        ' shown.
        If ExecSQLDR(SQLStmt, DT, 240, False, "") > 0 Then
            '' Initialize panels
            pnlTakeAtt.Visible = True
            TakeAtt1.Visible = False
            TakeAtt2.Visible = False
            ' The edit-history panel and its links are hidden in both branches, and nothing in
            ' this method shows them again.
            pnlEditHist.Visible = False
            EditHist1.Visible = False
            EditHist2.Visible = False

            '' Process roles
            For Each aDR As DataRow In DT.Rows
                ' Ctr starts at 1, so row 1 fills TakeAtt1 and row 2 fills TakeAtt2. On a third
                ' row Case Else leaves the loop.
                Select Case Ctr
                    Case 1
                        TakeAtt1.Visible = True
                        TakeAtt1.Text = NZStr(aDR("GroupName"), "")
                        ' The row's GroupID goes into the query string, so a GroupID of 12 gives
                        ' EventAttendance.aspx?GroupID=12.
                        TakeAtt1.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(aDR("GroupID"), 0)
                    Case 2
                        TakeAtt2.Visible = True
                        TakeAtt2.Text = NZStr(aDR("GroupName"), "")
                        TakeAtt2.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(aDR("GroupID"), 0)
                    Case Else
                        Exit For
                End Select

                '' Increment row counter
                Ctr += 1
            Next
        Else
            '' Initialize panels
            pnlTakeAtt.Visible = False
            pnlEditHist.Visible = False
        End If

        ' Counts, per group type, the person's group assignments whose ConsolidatedBitMask has bit
        ' 4 or bit 8 set. A mask of 12 passes both tests, while a mask of 2 passes neither and
        ' adds no count.
        SQLStmt = "SELECT COUNT(*) AS Cnt, GroupType " & _
                  "FROM vwCtcPRoles PR " & _
                  "INNER JOIN tblCtcRoleGDA GDA ON PR.PersonID = GDA.PersonID " & _
                  "INNER JOIN tblCtCGroups G ON GDA.GroupID = G.GroupID " & _
                  "WHERE (ConsolidatedBitMask & 4 = 4 OR ConsolidatedBitMask & 8 = 8) " & _
                  "AND PR.PersonID=" & CurrID & " " & _
                  "GROUP BY GroupType"

        '' Execute query
        DT = Nothing

        ' Whatever this query returns, pnlDLCell ends up visible; only the folder in the URL
        ' depends on whether any row came back.
        If ExecSQLDR(SQLStmt, DT, 240, False, "") > 0 Then
            '' Process roles
            For Each aDR As DataRow In DT.Rows
                If aDR(1).ToString.Equals("Cell") Then
                    pnlDLCell.Visible = True
                    ' Every returned row, whatever its GroupType, opens the \BrateRen root folder.
                    DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\BrateRen&Embed=1"
                Else
                    pnlDLCell.Visible = True
                    DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\BrateRen&Embed=1"
                End If
            Next
        Else
            ' A person with no such role gets the \BrateRen\Members folder instead.
            pnlDLCell.Visible = True
            DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\BrateRen\Members&Embed=1"
        End If

        ' This query has no ORDER BY, so the database's row order decides which two groups fill
        ' MyCtc1 and MyCtc2.
        SQLStmt = "SELECT DISTINCT GroupID,GroupName " & _
                  "FROM vwGenesisLeaders " & _
                  "WHERE PersonID=" & CurrID

        '' Execute query
        DT = Nothing
        ' The counter must be reset because the first loop can leave Ctr at 2 or 3. Left at 2, the
        ' first leader row would skip MyCtc1; left at 3, the loop would exit at once.
        Ctr = 1

        If ExecSQLDR(SQLStmt, DT, 240, False, "") > 0 Then
            '' Initialize panels
            pnlMyCtc.Visible = True
            MyCtc1.Visible = False
            MyCtc2.Visible = False

            '' Process leaders
            For Each aDR As DataRow In DT.Rows
                Select Case Ctr
                    Case 1
                        MyCtc1.Visible = True
                        MyCtc1.Text = NZStr(aDR("GroupName"), "")
                        ' The group name is escaped for the Title parameter, so a name like "Youth
                        ' & Kids" becomes Youth%20%26%20Kids. The ID is added as a plain number.
                        MyCtc1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" & _
                                     NZInt(aDR("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(aDR("GroupName"), ""))
                    Case 2
                        MyCtc2.Visible = True
                        MyCtc2.Text = NZStr(aDR("GroupName"), "")
                        MyCtc2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" & _
                                     NZInt(aDR("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(aDR("GroupName"), ""))
                    Case Else
                        Exit For
                End Select

                '' Increment row counter
                Ctr += 1
            Next
        Else
            '' Initialize panels
            pnlMyCtc.Visible = False
        End If
    End Sub
End Class
