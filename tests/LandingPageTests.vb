' The landing pages, opened by a signed-in person: the links their groups, leaders and security groups give them.
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Classes in the xUnit "Site" collection never run in parallel with one another, and they receive
''' their Site through the constructor.
''' </summary>
<Collection("Site")>
Public Class LandingPageTests
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
    End Sub

    ''' <summary>
    ''' A person who takes attendance for slots + 1 groups: a cell group and ministries they lead (bit 4), the last in
    ''' DispOrder one they assist (bit 8, so it is no leader group); DispOrder runs against the order of making. The
    ''' cell group's parent zone is led by a pastor; its label names the English district.
    ''' </summary>
    Private Function Leader(slots As Integer, ByRef groups As List(Of Integer), ByRef pastor As Site.Person) As Site.Person
        Dim p = S.NewPerson()
        groups = New List(Of Integer)
        ' Counting down while inserting at index 0 leaves groups in DispOrder order. For slots =
        ' 2, i = 3 makes the group given 8 with DispOrder 3, i = 2 makes a ministry with DispOrder
        ' 2, and i = 1 makes the cell group. That gives groups = {cell, ministry, assisted}, so
        ' groups(k) always has DispOrder k + 1.
        For i = slots + 1 To 1 Step -1
            Dim g = If(i = 1, S.NewGroup("Cell", "Leader", 4), S.NewGroup("Ministry", "Leader", If(i = slots + 1, 8, 4)))
            S.Exec("UPDATE tblCtcGroups SET DispOrder = @p0 WHERE GroupID = @p1", i, g)
            ' p is joined as "Leader" to every group, the last one included; in this loop the only
            ' thing that sets the last group apart is the 8 passed to NewGroup.
            S.Join(p, g, "Leader")
            groups.Insert(0, g)
        Next
        pastor = S.NewPerson()
        Dim zone = S.NewGroup("Zone", "Leader", 4)
        S.Join(pastor, zone, "Leader")
        ' The appended " <Ps>" holds angle brackets, so the page has to HTML-encode the name,
        ' which is why the contact check expects " &lt;Ps&gt;".
        S.Exec("UPDATE tblCtcPersons SET DisplayName = DisplayName + ' <Ps>' WHERE PersonID = @p0", pastor.PersonID)
        ' The layout row and the hierarchy row both link the zone to groups(0), the cell group,
        ' and never to the ministries; the label's Essential Cell and English District parts are
        ' the same ones the SELDETIA row expects in its download text.
        S.Exec("INSERT INTO tblCtcGroupsLayout (ParentGroupID, ChildGroupID, Matrix) VALUES (@p0, @p1, 1)", zone, groups(0))
        S.Exec("INSERT INTO tblCtcGroupHierarchy (ParentGroupID, ChildGroupID, ChildLabel) VALUES (@p0, @p1, @p2)", zone, groups(0),
               "Church/English/SELDETIA/SDC Office/Essential Cell/English District/Zone/Cell")
        Return p
    End Function

    Private Function Name(groupId As Integer) As String
        Return CStr(S.Exec("SELECT GroupName FROM tblCtcGroups WHERE GroupID = @p0", groupId))
    End Function

    ''' <summary>
    ''' Matches the first anchor whose id attribute equals id exactly and whose text holds no nested
    ''' tag; the closing quote keeps "TakeAtt1" from matching "TakeAtt10". Returns the decoded text,
    ''' or Nothing when no such anchor exists.
    ''' </summary>
    Private Shared Function LinkText(html As String, id As String) As String
        Dim m = Regex.Match(html, "<a [^>]*id=""" & id & """[^>]*>([^<]*)</a>")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <param name="att">the attendance link's URL: {0} GroupID, {1} PersonID</param>
    ''' <param name="hist">the history link's URL ({0} GroupID, {1} group name); "" when the page has none</param>
    ''' <param name="download">what the page shows a leader for downloads</param>
    <Theory>
    <InlineData("LandingPage_Elim", 2, "/EventAttendance/EventAttendance.aspx?GroupID={0}", "/BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam={0}&Title={1}", "Path=\Cell Groups\English\Care Cell Lessons&BuildPath=1")>
    <InlineData("LandingPage_Faith", 2, "/EventAttendance/EventAttendance.aspx?GroupID={0}", "", "Path=\BrateRen&Embed=1")>
    <InlineData("LandingPage_HOPE", 3, "/EventAttendance/Attendance01.aspx?GID={0}&PID={1}", "/BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam={0}&Title={1}", "Path=\HOPE&BuildPath=1")>
    <InlineData("LandingPage_PRIBEVAN", 3, "/EventAttendance/EventAttendance.aspx?GroupID={0}", "/BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam={0}&Title={1}", "Path=\PRIBEVAN&Embed=1&BuildPath=1")>
    <InlineData("LandingPage_SELDETIA", 3, "/EventAttendance/EventAttendance.aspx?GroupID={0}", "/BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam={0}&Title={1}", "Essential Cell\English District\Cell Meeting Guide&Embed=1")>
    <InlineData("LandingPage_SOLNEZO", 3, "/EventAttendance/EventAttendance.aspx?GroupID={0}", "/BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam={0}&Title={1}", "viewFolder.aspx?RootID=1&Path=\SOLNEZO&Embed=1")>
    <InlineData("LandingPage_SYTEVIO", 3, "/EventAttendance/EventAttendance.aspx?GroupID={0}", "/iContact/Groups/GroupTabs1.aspx?Key=4&GroupID={0}", "viewFolder.aspx?RootID=1&Path=\SYTEVIO&Embed=1")>
    <InlineData("LandingPage_Seltano", 3, "/EventAttendance/EventAttendance.aspx?GroupID={0}", "/BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabKey=4&TabParam={0}&Title={1}", "id=""pnlDL5E""")>
    Public Sub ALeaderSeesTheirFirstGroupsLeaderGroupsAndDownloads(page As String, slots As Integer, att As String, hist As String, download As String)
        Dim groups As List(Of Integer) = Nothing, pastor As Site.Person = Nothing
        Dim p = Leader(slots, groups, pastor)
        Dim url = page & ".aspx"
        Dim html = S.GetPage(url, p.LoginID)

        ' Slot links are numbered from 1 while groups is zero-based: with slots = 3, TakeAtt1 to
        ' TakeAtt3 must name groups(0) to groups(2), in DispOrder.
        For i = 1 To slots
            Assert.Equal(Name(groups(i - 1)), LinkText(html, "TakeAtt" & i))
        Next
        ' groups(slots) is the group p only assists, so its name must appear nowhere on the page,
        ' not merely outside the slot links.
        Assert.DoesNotContain(Name(groups(slots)), html)
        ' The attendance link opens the first slot, the cell group; when the row's URL has no {1},
        ' the PersonID argument simply goes unused.
        Assert.EndsWith(String.Format(att, groups(0), p.PersonID), S.Click(url, html, p.LoginID, "TakeAtt1"))
        ' The history link is checked on the second slot. The Faith row passes "" to skip it, and
        ' the group name goes into the expected URL unencoded.
        If hist <> "" Then Assert.EndsWith(String.Format(hist, groups(1), Name(groups(1))), S.Click(url, html, p.LoginID, "EditHist2"))
        ' MyCtc1 may name any of the first slots groups, so the test checks membership in that set
        ' rather than a fixed group; a missing anchor gives Nothing and fails.
        Assert.Contains(LinkText(html, "MyCtc1"), groups.Take(slots).Select(AddressOf Name))
        ' The page is decoded first, so "&amp;" in its markup compares equal to the plain "&" in
        ' the download strings.
        Assert.Contains(download, WebUtility.HtmlDecode(html))
        If page.EndsWith("Elim") OrElse page.EndsWith("SELDETIA") Then
            ' The label text is taken raw, so the pastor's suffix is matched while still encoded;
            ' the notify link likewise shows its "&" as "&amp;".
            Assert.Contains(pastor.Name & " &lt;Ps&gt;", Regex.Match(html, "id=""lblContactZP""[^>]*>([^<]*)<").Groups(1).Value)
            Assert.Contains("href=""NotifyLeaders.aspx?Type=ZP&amp;GroupID=" & groups(0) & """", html)
        End If
    End Sub

    <Fact>
    Public Sub HopeShowsFacilityBookingToASecurityGroupNamedInAFacilitysTarget()
        Dim p = S.NewPerson(), secGroup = Site.Unique("Ushers")
        S.SecGroup(p, secGroup)
        ' Target lists two braced names with the person's group second, so the panel appears only
        ' if a match past the first entry counts; AdminTarget names a group the person never
        ' joins.
        S.Exec("INSERT INTO tblFAFacilities (FacilityName, Target, AdminTarget) VALUES ('Hall', @p0, '{Staff}')", "{Choir}{" & secGroup & "}")
        Assert.Contains("id=""pnlFacBooking""", S.GetPage("LandingPage_HOPE.aspx", p.LoginID))
    End Sub

    <Fact>
    Public Sub PribevanShowsTheCollectionPanelToAPaymentCoordinator()
        Dim p = S.NewPerson()
        ' The person joins no group at all; the only thing granted is this security group.
        S.SecGroup(p, "Payment Coordinator")
        Assert.Contains("id=""pnlCollection""", S.GetPage("LandingPage_PRIBEVAN.aspx", p.LoginID))
    End Sub

    <Fact>
    Public Sub PribevanGivesALifeGroupLeaderTheDownloadsButNoLeaderGroups()
        Dim p = S.NewPerson()
        ' A person leading a "Life Group" created with 4 must still get the leader download path,
        ' but not the pnlMyCtc panel.
        S.Join(p, S.NewGroup("Life Group", "Leader", 4), "Leader")
        Dim html = S.GetPage("LandingPage_PRIBEVAN.aspx", p.LoginID)
        Assert.Contains("Path=\PRIBEVAN&Embed=1&BuildPath=1", WebUtility.HtmlDecode(html))
        Assert.DoesNotContain("id=""pnlMyCtc""", html)
    End Sub

    <Fact>
    Public Sub APersonWithNoGroupsSeesThosePanelsHiddenAndTheMembersDownloads()
        Dim p = S.NewPerson()
        ' Each entry is "page suffix|expected members download". "Elim|" splits into {"Elim", ""},
        ' and an empty second part means no download text is checked for that page.
        Dim pages = {"Elim|", "Faith|Path=\BrateRen\Members&Embed=1", "HOPE|Path=\HOPE&BuildPath=1", "PRIBEVAN|Path=\PRIBEVAN\Members&Embed=1",
                     "SELDETIA|", "SOLNEZO|Path=\SOLNEZO\Discipleship&Embed=1", "SYTEVIO|Path=\SYTEVIO\Members&Embed=1", "Seltano|"}
        For Each pg In pages
            Dim parts = pg.Split("|"c)
            Dim html = S.GetPage("LandingPage_" & parts(0) & ".aspx", p.LoginID)
            ' The form check shows that a real page came back, so the absent panels are not
            ' explained by an error page.
            Assert.Contains("<form", html)
            ' Every listed panel id found on the page is collected; on Faith alone pnlContactZP
            ' may still render for a person with no groups, so it is excused there.
            Dim shown = Regex.Matches(html, "id=""(pnl(TakeAtt|EditHist|MyCtc|ContactZP|FacBooking|Collection|DL5E))""").Cast(Of Match)().
                Select(Function(m) m.Groups(1).Value).Where(Function(id) Not (parts(0) = "Faith" AndAlso id = "pnlContactZP"))
            Assert.True(Not shown.Any(), parts(0) & " shows " & String.Join(", ", shown))
            If parts(1) <> "" Then Assert.Contains(parts(1), WebUtility.HtmlDecode(html))
        Next
    End Sub
End Class
