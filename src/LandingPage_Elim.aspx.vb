' Builds the signed-in person's landing page of shortcut links. Page_Load clears the status label
' on every request but calls InitLinks only on the first load. InitLinks runs several queries
' keyed on the current person's ID and shows or hides each panel depending on whether rows came
' back. Attendance and history links use the first two groups by display order, the lesson and
' zone pastor panels depend on a single cell group, and the leader contact links use the first two
' led groups.
Option Compare Text

Imports iContact.iContact

Public Class LandingPage_Elim
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every request, including postbacks, so a message shows only on the request
        ' that sets it.
        lblStatus.Text = ""
        If Not IsPostBack Then
            ' Skipped on postback, so the links are not rebuilt then.
            InitLinks()
        End If
    End Sub

    Private Sub InitLinks()
        Dim DR As DataRow, DT As DataTable, sSQL As String
        Dim nPersonID As Integer = GetCurrentPersonID()
        'Set up Take Attendance links
        sSQL = "SELECT DISTINCT GroupID,GroupName,DispOrder FROM vwAttendanceTakers WHERE PersonID=" & nPersonID & " ORDER BY DispOrder"
        ' nRows picks the link slot. With three groups, rows 1 and 2 fill slots 1 and 2, and row 3
        ' reaches Case Else and leaves the loop.
        DT = Nothing : Dim nRows As Integer = 1
        If ExecSQLDR(sSQL, DT, 240, False, "") > 0 Then
            ' Both slots are hidden first so that with only one row, the second slot stays hidden.
            pnlTakeAtt.Visible = True : TakeAtt1.Visible = False : TakeAtt2.Visible = False
            pnlEditHist.Visible = True : EditHist1.Visible = False : EditHist2.Visible = False
            For Each DR In DT.Rows
                Select Case nRows
                    Case 1
                        TakeAtt1.Visible = True : TakeAtt1.Text = NZStr(DR("GroupName"), "")
                        TakeAtt1.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(DR("GroupID"), 0)
                        EditHist1.Visible = True : EditHist1.Text = NZStr(DR("GroupName"), "")
                        ' Uses the same tab page as the leader links below, but with TabKey 4
                        ' instead of 2. The group name is escaped so spaces or ampersands survive
                        ' in the query string.
                        EditHist1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(DR("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(DR("GroupName"), ""))
                    Case 2
                        TakeAtt2.Visible = True : TakeAtt2.Text = NZStr(DR("GroupName"), "")
                        TakeAtt2.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(DR("GroupID"), 0)
                        EditHist2.Visible = True : EditHist2.Text = NZStr(DR("GroupName"), "")
                        EditHist2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam=" & NZInt(DR("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(DR("GroupName"), ""))
                    Case Else : Exit For
                End Select
                nRows += 1
            Next
        Else
            pnlTakeAtt.Visible = False
            pnlEditHist.Visible = False
        End If
        'Set up Care Cell Phases and Lessons links
        Dim nGroupID As Integer, sCtcGrpTrace As String
        sSQL = "SELECT TOP 1 GroupID FROM vwGenesisCellLeaders WHERE PersonID=" & nPersonID
        ' NZInt turns a missing row into 0, and any value not above 0 takes the Else branch that
        ' hides the lesson and contact panels.
        nGroupID = NZInt(ExecSQLScalar(sSQL, 240, False, ""), 0)
        If nGroupID > 0 Then
            '--Care Cell Lessons links
            sSQL = "SELECT ChildLabel FROM tblCtcGroupHierarchy WHERE childGroupID=" & SQLQuotes(nGroupID, DBType.DBNumeric)
            sCtcGrpTrace = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
            ' Option Compare Text makes InStr case-insensitive here. The first matching language
            ' wins. If none matches, pnlDLCell is left as it was.
            If InStr(sCtcGrpTrace, "/English/") > 0 Then
                pnlDLCell.Visible = True
                DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\Cell Groups\English\Care Cell Lessons&BuildPath=1"
            ElseIf InStr(sCtcGrpTrace, "/Chinese/") > 0 Then
                pnlDLCell.Visible = True
                DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\Cell Groups\Chinese\Care Cell Lessons&BuildPath=1"
            ElseIf InStr(sCtcGrpTrace, "/Myanmar/") > 0 Then
                pnlDLCell.Visible = True
                DLCell.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\Cell Groups\Myanmar\Care Cell Lessons&BuildPath=1"
            End If

            '--Zone Pastor Contact
            sSQL = "DECLARE @GLNames nvarchar(500); SELECT @GLNames=COALESCE(@GLNames+',','')+PR.DisplayName FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroupRoles GR ON GL.ParentGroupID=GR.GroupID INNER JOIN tblCtcRoleTags RT ON GR.TagName=RT.TagName INNER JOIN vwCtcPRoles PR ON PR.RoleID=RT.RoleID " & _
                   "WHERE GL.ChildGroupID=" & nGroupID & " AND GL.Matrix=1 AND GR.GroupRoleBitMask & 4 = 4; SELECT @GLNames;"
            ' The query joins the display names into one comma-separated string, keeping only
            ' roles whose bitmask has bit 4 set. The result is HTML-encoded because it comes from
            ' the database and goes into a label.
            lblContactZP.Text = Server.HtmlEncode(NZStr(ExecSQLScalar(sSQL, 240, False, ""), ""))
            ' A NULL or empty result becomes "", which hides the panel. The link URL is still set
            ' either way.
            pnlContactZP.Visible = Len(lblContactZP.Text) > 0
            ContactZP.NavigateUrl = "NotifyLeaders.aspx?Type=ZP&GroupID=" & nGroupID
        Else
            pnlDLCell.Visible = False
            pnlContactZP.Visible = False
        End If
        'Contact My Group Leaders links
        sSQL = "SELECT DISTINCT GroupID,GroupName FROM vwGenesisLeaders WHERE PersonID=" & nPersonID
        ' DT and the slot counter are reset so the second list starts again at slot 1.
        DT = Nothing : nRows = 1
        If ExecSQLDR(sSQL, DT, 240, False, "") > 0 Then
            pnlMyCtc.Visible = True : MyCtc1.Visible = False : MyCtc2.Visible = False
            For Each DR In DT.Rows
                Select Case nRows
                    Case 1
                        MyCtc1.Visible = True : MyCtc1.Text = NZStr(DR("GroupName"), "")
                        MyCtc1.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" & NZInt(DR("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(DR("GroupName"), ""))
                    Case 2
                        MyCtc2.Visible = True : MyCtc2.Text = NZStr(DR("GroupName"), "")
                        MyCtc2.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=2&TabParam=" & NZInt(DR("GroupID"), 0) & "&Title=" & Uri.EscapeDataString(NZStr(DR("GroupName"), ""))
                    Case Else : Exit For
                End Select
                nRows += 1
            Next
        Else
            pnlMyCtc.Visible = False
        End If
        ' These three panels are hidden on every call, whatever the queries returned.
        pnlViewRpts.Visible = False : pnlContactDP.Visible = False : pnlContactDJCL.Visible = False
    End Sub
End Class
