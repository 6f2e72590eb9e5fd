' NotifyLeaders.aspx: a cell leader writes to their zone pastor; the mail lands in the pickup folder.
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Shares the one Site fixture with every other class in the "Site" collection, so all their mails
''' land in the same pickup folder.
''' </summary>
<Collection("Site")>
Public Class NotifyLeadersTests
    Private ReadOnly S As Site
    Private ReadOnly Leader, Pastor As Site.Person
    Private ReadOnly Cell As Integer

    ''' <summary>Leader leads cell group Cell, whose parent zone (Matrix layout) Pastor leads.</summary>
    Public Sub New(site As Site)
        S = site
        ' xUnit builds a new instance for each test, so each test gets its own leader, pastor and
        ' cell, while the database persists across tests.
        Leader = S.NewPerson() : Pastor = S.NewPerson()
        Cell = S.NewGroup("Cell", "Leader", 4)
        S.Join(Leader, Cell, "Leader")
        Dim zone = S.NewGroup("Zone", "Leader", 4)
        S.Join(Pastor, zone, "Leader")
        ' Matrix 1 records the zone as the cell's parent, and the tests expect the page to reach
        ' Pastor through this row.
        S.Exec("INSERT INTO tblCtcGroupsLayout (ParentGroupID, ChildGroupID, Matrix) VALUES (@p0, @p1, 1)", zone, Cell)
    End Sub

    Private Function Value(html As String, id As String) As String
        ' Takes the first input or textarea whose id is exactly id and returns its decoded value
        ' attribute; a missing element or attribute gives an empty string, because a failed match
        ' has an empty Value.
        Dim input = Regex.Match(html, "<(input|textarea)[^>]*id=""" & id & """[^>]*>").Value
        Return Net.WebUtility.HtmlDecode(Regex.Match(input, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The pickup folder's mails naming the leader (their subject does).</summary>
    Private Function LeadersMails() As String()
        ' The pickup folder is shared by the whole collection, so only mails containing this
        ' test's unique leader name count.
        Return S.Mails().Where(Function(m) m.Contains(Leader.Name)).ToArray()
    End Function

    <Fact>
    Public Sub OpeningFillsTheRecipientsAndSendingDeliversTheMail()
        Dim url = "NotifyLeaders.aspx?Type=ZP&GroupID=" & Cell
        Dim html = S.GetPage(url, Leader.LoginID)
        Assert.Equal(Pastor.Email, Value(html, "txtTo"))
        Assert.Equal(Leader.Email, Value(html, "txtCc"))
        Assert.Equal("Message to ZP from " & Leader.Name, Value(html, "txtSubject"))

        ' cfmSendEmail has no $, so PostBack resolves it to the full postback ID; the apostrophes
        ' check that the message reaches the mail unaltered.
        Dim sent = S.PostBack(url, html, Leader.LoginID, target:="cfmSendEmail", fields:=New Dictionary(Of String, String) From {{"txtMsg", "Please pray for us, O'Brien's family."}})
        Assert.Contains("Email sent!", sent)
        ' Exactly one mail for this leader, so the send did not fire twice.
        Dim mail = Assert.Single(LeadersMails())
        Assert.Matches("(?m)^To: .*" & Regex.Escape(Pastor.Email), mail)
        Assert.Matches("(?m)^Cc: .*" & Regex.Escape(Leader.Email), mail)
        Assert.Contains("Subject: Message to ZP from " & Leader.Name, mail)
        Assert.Contains("Please pray for us, O'Brien's family.", mail)
    End Sub

    <Fact>
    Public Sub ALeaderWithoutAnEmailDropsNoOtherAddress()
        ' The constructor keeps the zone's ID only in a local, so it is read back from the layout
        ' row it wrote.
        Dim zone = CInt(S.Exec("SELECT ParentGroupID FROM tblCtcGroupsLayout WHERE ChildGroupID = @p0", Cell))
        Dim zoneNoMail = S.NewPerson(), zoneOther = S.NewPerson(), cellNoMail = S.NewPerson(), cellOther = S.NewPerson()
        ' One leader without an email sits on each side, next to one who has an email.
        S.Exec("UPDATE tblCtcRoles SET Email1 = NULL WHERE RoleID IN (@p0, @p1)", zoneNoMail.RoleID, cellNoMail.RoleID)
        S.Join(zoneNoMail, zone, "Leader") : S.Join(zoneOther, zone, "Leader")
        S.Join(cellNoMail, Cell, "Leader") : S.Join(cellOther, Cell, "Leader")
        Dim html = S.GetPage("NotifyLeaders.aspx?Type=ZP&GroupID=" & Cell, Leader.LoginID)
        ' The expected To holds exactly the pastor and zoneOther, so zoneNoMail adds no entry, not
        ' even an empty one; ordering by x <> Pastor.Email puts the pastor (key False) first, so
        ' the page's own order does not matter.
        Assert.Equal({Pastor.Email, zoneOther.Email}, Value(html, "txtTo").Split(","c).OrderBy(Function(x) x <> Pastor.Email))
        Assert.Equal({Leader.Email, cellOther.Email}, Value(html, "txtCc").Split(","c).OrderBy(Function(x) x <> Leader.Email))
    End Sub

    <Fact>
    Public Sub SendingWithoutAMessageIsRefused()
        Dim url = "NotifyLeaders.aspx?Type=ZP&GroupID=" & Cell
        ' No fields are given, so txtMsg is posted as rendered, empty.
        Dim sent = S.PostBack(url, S.GetPage(url, Leader.LoginID), Leader.LoginID, target:="cfmSendEmail")
        Assert.Contains("Please specify a message before sending.", sent)
        ' A refusal means no mail for this leader at all.
        Assert.Empty(LeadersMails())
    End Sub

    <Fact>
    Public Sub AnUnknownTypeDisablesSending()
        Dim html = S.GetPage("NotifyLeaders.aspx?Type=XX&GroupID=" & Cell, Leader.LoginID)
        Assert.Contains("Cannot locate appropriate contact to send to - please check with support.", html)
        ' Accepts id and disabled in either order inside the button's tag.
        Assert.Matches("<input[^>]*(id=""cfmSendEmail""[^>]*disabled=""disabled""|disabled=""disabled""[^>]*id=""cfmSendEmail"")", html)
    End Sub
End Class
