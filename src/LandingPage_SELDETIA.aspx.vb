''' <summary>
''' Builds a landing page of links for the current person. On first load it hides every link panel
''' and slot, then runs queries keyed on the person's ID and shows only what they return.
''' Attendance-taker groups fill up to three pairs of take-attendance and edit-history links. A
''' cell-leader group, or failing that a zone-leader group, chooses a meeting-guide folder link from
''' its hierarchy label and lists the leaders to contact. Leader groups fill up to three group
''' links.
''' </summary>
Public Class LandingPage_SELDETIA
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The status label is cleared on every request, postbacks included, so a message shows
        ' only on the request that sets it.
        lblStatus.Text = ""

        ' Links are built only on the first request; postbacks do not recompute them.
        If Not IsPostBack Then
            InitLinks()
        End If
    End Sub

    ''' <summary>
    ''' Every panel and slot is hidden first, so each one becomes visible only when a query below
    ''' returns data for it. A person with no matching rows sees none of them.
    ''' </summary>
    Private Sub InitLinks()
        Dim sSQL As String, oDR As DataRow, oDT As DataTable, oDR1 As DataRow
        Dim lPersonID As Integer
        Dim iCnt As Integer = 0, ZPGroupID As Integer, DPGroupID As Integer
        Dim DPGroupLabel As String, ZPGroupLabel As String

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

        lPersonID = iContact.GetCurrentPersonID

        ' DISTINCT with ORDER BY DispOrder means the first three groups in display order take the
        ' three slots.
        sSQL = "SELECT DISTINCT GroupID,GroupName,DispOrder " &
            "FROM vwAttendanceTakers " &
            "WHERE PersonID=" & lPersonID & " " &
            "ORDER BY DispOrder"
        oDT = Nothing
        ' The counter starts at 1 so the first row maps to slot 1.
        iCnt = 1
        ' ExecSQLDR must return a count above zero before oDT's rows are read; otherwise both
        ' attendance panels stay hidden.
        If ExecSQLDR(sSQL, oDT) > 0 Then
            pnlTakeAtt.Visible = True
            pnlEditHist.Visible = True
            ' Each row fills a matched pair: a take-attendance link and an edit-history link for
            ' the same group.
            For Each oDR In oDT.Rows
                Select Case iCnt
                    Case 1
                        TakeAtt1.Visible = True
                        TakeAtt1.Text = NZStr(oDR("GroupName"))
                        TakeAtt1.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(oDR("GroupID"))
                        EditHist1.Visible = True
                        EditHist1.Text = NZStr(oDR("GroupName"))
                        ' The edit-history link opens tabs.htm on TabKey 4 for the group. The
                        ' title is escaped so names with spaces or ampersands do not break the
                        ' query string; for example, "A & B" becomes "A%20%26%20B".
                        EditHist1.URL = "../../BCMain/tabs.htm" & _
                        "?Prefix=" & "Ctc" & _
                        "&DynType=" & "Groups" & _
                        "&TabKey=" & "4" & _
                        "&TabParam=" & NZInt(oDR("GroupID")) & _
                        "&Title=" & Uri.EscapeDataString(NZStr(oDR("GroupName")))
                    Case 2
                        TakeAtt2.Visible = True
                        TakeAtt2.Text = NZStr(oDR("GroupName"))
                        TakeAtt2.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(oDR("GroupID"))
                        EditHist2.Visible = True
                        EditHist2.Text = NZStr(oDR("GroupName"))
                        EditHist2.URL = "../../BCMain/tabs.htm" & _
                        "?Prefix=" & "Ctc" & _
                        "&DynType=" & "Groups" & _
                        "&TabKey=" & "4" & _
                        "&TabParam=" & NZInt(oDR("GroupID")) & _
                        "&Title=" & Uri.EscapeDataString(NZStr(oDR("GroupName")))
                    Case 3
                        TakeAtt3.Visible = True
                        TakeAtt3.Text = NZStr(oDR("GroupName"))
                        TakeAtt3.URL = "../EventAttendance/EventAttendance.aspx?GroupID=" & NZInt(oDR("GroupID"))
                        EditHist3.Visible = True
                        EditHist3.Text = NZStr(oDR("GroupName"))
                        EditHist3.URL = "../../BCMain/tabs.htm" & _
                        "?Prefix=" & "Ctc" & _
                        "&DynType=" & "Groups" & _
                        "&TabKey=" & "4" & _
                        "&TabParam=" & NZInt(oDR("GroupID")) & _
                        "&Title=" & Uri.EscapeDataString(NZStr(oDR("GroupName")))
                    ' A fourth row ends the loop, so extra groups are not shown; a person in five
                    ' groups sees only the first three.
                    Case Else
                        Exit For
                End Select
                iCnt += 1
            Next
        End If

        ' TOP 1 keeps a single cell-leader group. NZInt turns a missing row into 0, which sends
        ' control to the zone-leader branch.
        sSQL = "SELECT TOP 1 GroupID FROM vwGenesisCellLeaders WHERE PersonID=" & lPersonID
        ZPGroupID = NZInt(ExecSQLScalar(sSQL), 0)

        If ZPGroupID > 0 Then
            ' In this branch the panel is shown as soon as a group is found, before any label is
            ' matched.
            pnlDL5E.Visible = True

            sSQL = "SELECT ChildLabel FROM tblCtcGroupHierarchy WHERE childGroupID=" & SQLQuotes(ZPGroupID, DBType.DBNumeric)
            ZPGroupLabel = NZStr(ExecSQLScalar(sSQL), "")

            ' InStr with CompareMethod.Text is a case-insensitive substring test, so the label
            ' only has to contain the district path somewhere. The three districts are tested in
            ' order, and the first match sets the link.
            If InStr(ZPGroupLabel, "SELDETIA/SDC Office/Essential Cell/English District/", CompareMethod.Text) > 0 Then
                pnlDL5E.Visible = True
                DL5E.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\SDO\SELDETIA\SDC Office\Essential Cell\English District\Cell Meeting Guide&Embed=1&BuildPath=1"
            ElseIf InStr(ZPGroupLabel, "SELDETIA/SDC Office/Essential Cell/Chinese District/", CompareMethod.Text) > 0 Then
                pnlDL5E.Visible = True
                DL5E.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\SDO\SELDETIA\SDC Office\Essential Cell\Chinese District\Cell Meeting Guide&Embed=1&BuildPath=1"
            ElseIf InStr(ZPGroupLabel, "SELDETIA/SDC Office/Essential Cell/Youth District/", CompareMethod.Text) > 0 Then
                pnlDL5E.Visible = True
                DL5E.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\SDO\SELDETIA\SDC Office\Essential Cell\Youth District\Cell Meeting Guide&Embed=1&BuildPath=1"
            End If

            ' Concatenates leader display names into one comma-separated value across rows;
            ' COALESCE prevents a leading comma on the first name. Only matrix parents whose role
            ' bitmask has bit 4 set qualify: 6 & 4 = 4 passes, 3 & 4 = 0 fails. With no rows,
            ' @GLNames stays NULL.
            sSQL = "DECLARE @GLNames nvarchar(500); " &
            "SELECT @GLNames=COALESCE(@GLNames+',','')+PR.DisplayName " &
            "FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroupRoles GR ON GL.ParentGroupID=GR.GroupID " &
            "INNER JOIN tblCtcRoleTags RT ON GR.TagName=RT.TagName INNER JOIN vwCtcPRoles PR ON PR.RoleID=RT.RoleID " &
            "WHERE GL.ChildGroupID=" & ZPGroupID & " AND GL.Matrix=1 AND GR.GroupRoleBitMask & 4 = 4; " &
            "SELECT @GLNames;"
            ' NZStr turns a NULL result into an empty string, and the names are HTML-encoded
            ' before they go into the label.
            lblContactZP.Text = Server.HtmlEncode(NZStr(ExecSQLScalar(sSQL), ""))

            ' The contact panel appears only when at least one name came back.
            pnlContactZP.Visible = Len(lblContactZP.Text) > 0

            ' Type=ZP and the group ID tell NotifyLeaders.aspx which group's leaders to notify.
            ContactZP.NavigateUrl = "NotifyLeaders.aspx?Type=ZP" &
                "&GroupID=" & ZPGroupID
        Else
            ' The zone-leader lookup runs only when no cell-leader group was found, so a person
            ' who is both gets only the cell-leader links.
            sSQL = "SELECT TOP 1 GroupID FROM vwGenesisZoneLeaders WHERE PersonID=" & lPersonID
            DPGroupID = NZInt(ExecSQLScalar(sSQL), 0)

            If DPGroupID > 0 Then
                sSQL = "SELECT ChildLabel FROM tblCtcGroupHierarchy WHERE childGroupID=" & SQLQuotes(DPGroupID, DBType.DBNumeric)
                DPGroupLabel = NZStr(ExecSQLScalar(sSQL), "")

                ' Same district matching as the cell-leader branch, but here the panel becomes
                ' visible only when a label matches.
                If InStr(DPGroupLabel, "SELDETIA/SDC Office/Essential Cell/English District/", CompareMethod.Text) > 0 Then
                    pnlDL5E.Visible = True
                    DL5E.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\SDO\SELDETIA\SDC Office\Essential Cell\English District\Cell Meeting Guide&Embed=1&BuildPath=1"
                ElseIf InStr(DPGroupLabel, "SELDETIA/SDC Office/Essential Cell/Chinese District/", CompareMethod.Text) > 0 Then
                    pnlDL5E.Visible = True
                    DL5E.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\SDO\SELDETIA\SDC Office\Essential Cell\Chinese District\Cell Meeting Guide&Embed=1&BuildPath=1"
                ElseIf InStr(DPGroupLabel, "SELDETIA/SDC Office/Essential Cell/Youth District/", CompareMethod.Text) > 0 Then
                    pnlDL5E.Visible = True
                    DL5E.NavigateUrl = "../iFM/file_manager_embed.htm?RootID=1&Path=\SDO\SELDETIA\SDC Office\Essential Cell\Youth District\Cell Meeting Guide&Embed=1&BuildPath=1"
                End If

                sSQL = "DECLARE @GLNames nvarchar(500); " &
                "SELECT @GLNames=COALESCE(@GLNames+',','')+PR.DisplayName " &
                "FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroupRoles GR ON GL.ParentGroupID=GR.GroupID " &
                "INNER JOIN tblCtcRoleTags RT ON GR.TagName=RT.TagName INNER JOIN vwCtcPRoles PR ON PR.RoleID=RT.RoleID " &
                "WHERE GL.ChildGroupID=" & DPGroupID & " AND GL.Matrix=1 AND GR.GroupRoleBitMask & 4 = 4; " &
                "SELECT @GLNames;"
                ' Same name concatenation and encoding as the cell-leader contact, applied to the
                ' zone-leader group.
                lblContactDP.Text = Server.HtmlEncode(NZStr(ExecSQLScalar(sSQL), ""))

                ' Shown only when the name list is non-empty.
                pnlContactDP.Visible = Len(lblContactDP.Text) > 0

                ' Type=DP distinguishes this notification from the cell-leader one.
                ContactDP.NavigateUrl = "NotifyLeaders.aspx?Type=DP" &
                    "&GroupID=" & DPGroupID
            End If
        End If

        ' These groups are ordered by name rather than by a display order, so the three slots go
        ' to the alphabetically first groups.
        sSQL = "SELECT DISTINCT GroupID,GroupName " &
               "FROM vwGenesisLeaders " &
               "WHERE PersonID=" & lPersonID & " " &
               "ORDER BY GroupName"
        ' oDT and the counter are reset because this query reuses them after the attendance query.
        oDT = Nothing
        iCnt = 1
        If ExecSQLDR(sSQL, oDT) > 0 Then
            pnlMyCtc.Visible = True
            For Each oDR1 In oDT.Rows
                Select Case iCnt
                    Case 1
                        MyCtc1.Visible = True
                        MyCtc1.Text = NZStr(oDR1("GroupName"))
                        ' Same tabs.htm target as edit history, but on TabKey 2.
                        MyCtc1.URL = "../../BCMain/tabs.htm" & _
                        "?Prefix=" & "Ctc" & _
                        "&DynType=" & "Groups" & _
                        "&TabKey=" & "2" & _
                        "&TabParam=" & NZInt(oDR1("GroupID")) & _
                        "&Title=" & Uri.EscapeDataString(NZStr(oDR1("GroupName")))
                    Case 2
                        MyCtc2.Visible = True
                        MyCtc2.Text = NZStr(oDR1("GroupName"))
                        MyCtc2.URL = "../../BCMain/tabs.htm" & _
                        "?Prefix=" & "Ctc" & _
                        "&DynType=" & "Groups" & _
                        "&TabKey=" & "2" & _
                        "&TabParam=" & NZInt(oDR1("GroupID")) & _
                        "&Title=" & Uri.EscapeDataString(NZStr(oDR1("GroupName")))
                    Case 3
                        MyCtc3.Visible = True
                        MyCtc3.Text = NZStr(oDR1("GroupName"))
                        MyCtc3.URL = "../../BCMain/tabs.htm" & _
                        "?Prefix=" & "Ctc" & _
                        "&DynType=" & "Groups" & _
                        "&TabKey=" & "2" & _
                        "&TabParam=" & NZInt(oDR1("GroupID")) & _
                        "&Title=" & Uri.EscapeDataString(NZStr(oDR1("GroupName")))
                    ' Same cap as the attendance loop: rows after the third are ignored.
                    Case Else
                        Exit For
                End Select
                iCnt += 1
            Next
        End If

    End Sub

End Class
