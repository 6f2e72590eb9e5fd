' Membership.aspx and the PersonSummary pages, opened for a person (?PID=) by someone allowed or not.
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Classes in the xUnit "Site" collection never run in parallel with one another.
''' </summary>
<Collection("Site")>
Public Class MembershipSummaryTests
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
    End Sub

    ''' <summary>
    ''' The exact alert script shown when the viewer may not see the record; both permission checks
    ''' look for it verbatim.
    ''' </summary>
    Private Const NoPermission = "alert('You do not have permission to view this record.')"

    ''' <summary>
    ''' Finds the first input tag whose name attribute is exactly name, then its value attribute
    ''' wherever it sits in that tag. A missing input or a missing value yields "" rather than
    ''' Nothing, because a failed match's group value is empty.
    ''' </summary>
    Private Shared Function Value(html As String, name As String) As String
        Dim input = Regex.Match(html, "<input[^>]*name=""" & name & """[^>]*>").Value
        Return Net.WebUtility.HtmlDecode(Regex.Match(input, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Dates come back as "yyyy-MM-dd", and NULL or Nothing come back as Nothing. Anything else is
    ''' cut to at most 10 characters, so "M-200" stays whole while a longer text keeps only its
    ''' first ten.
    ''' </summary>
    Private Function Stored(p As Site.Person, column As String) As String
        Dim v = S.Exec("SELECT " & column & " FROM tblCtcMembership WHERE PersonID = @p0", p.PersonID)
        Return If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, CStr(v).Substring(0, Math.Min(10, CStr(v).Length))))
    End Function

    <Fact>
    Public Sub MembershipShowsTheRecordAndSavesEdits()
        Dim p = S.NewPerson()
        S.Exec("INSERT INTO tblCtcMembership (PersonID, MemberNo, SalDate, BapCName) VALUES (@p0, 'M-100', '2001-02-03', 'St Mary')", p.PersonID)
        Dim url = "Membership.aspx?PID=" & p.PersonID
        Dim html = S.GetPage(url, p.LoginID)
        Assert.Equal("M-100", Value(html, "MemberNo"))
        Assert.Equal("2001-02-03", Value(html, "SalDate"))
        Assert.Equal("St Mary", Value(html, "BapCName"))

        ' Only MemberNo and SalDate are posted; the BapCName check afterwards shows that a field
        ' left as rendered keeps its stored value.
        Dim saved = S.PostBack(url, html, p.LoginID, button:="btnSave",
                               fields:=New Dictionary(Of String, String) From {{"MemberNo", "M-200"}, {"SalDate", "2010-05-06"}})
        Assert.Contains("Save successful!", saved)
        Assert.Equal("M-200", Stored(p, "MemberNo"))
        Assert.Equal("2010-05-06", Stored(p, "SalDate"))
        Assert.Equal("St Mary", Stored(p, "BapCName"))
    End Sub

    <Fact>
    Public Sub MembershipSaveInsertsTheRowWhenThereWasNone()
        Dim p = S.NewPerson(), admin = S.NewPerson()
        ' Membership in Security Admin lets this viewer open another person's record that has no
        ' membership row yet, so the save has to insert one.
        S.SecGroup(admin, "Security Admin")
        Dim url = "Membership.aspx?PID=" & p.PersonID
        Dim saved = S.PostBack(url, S.GetPage(url, admin.LoginID), admin.LoginID, button:="btnSave",
                               fields:=New Dictionary(Of String, String) From {{"MemberNo", "N-1"}, {"EffFrom", "2020-01-31"}})
        Assert.Contains("Save successful!", saved)
        Assert.Equal("N-1", Stored(p, "MemberNo"))
        Assert.Equal("2020-01-31", Stored(p, "EffFrom"))
    End Sub

    <Fact>
    Public Sub MembershipRefusesSomeoneNotAllowed()
        Dim p = S.NewPerson(), stranger = S.NewPerson()
        S.Exec("INSERT INTO tblCtcMembership (PersonID, MemberNo) VALUES (@p0, 'M-SECRET')", p.PersonID)
        Dim html = S.GetPage("Membership.aspx?PID=" & p.PersonID, stranger.LoginID)
        Assert.Contains(NoPermission, html)
        Assert.DoesNotContain("M-SECRET", html)
        ' The post is built from the refused page, and afterwards the stored MemberNo must still
        ' be "M-SECRET".
        Dim saved = S.PostBack("Membership.aspx?PID=" & p.PersonID, html, stranger.LoginID, button:="btnSave",
                               fields:=New Dictionary(Of String, String) From {{"MemberNo", "M-STRANGER"}})
        Assert.DoesNotContain("Save successful!", saved)
        Assert.Equal("M-SECRET", Stored(p, "MemberNo"))
    End Sub

    <Theory>
    <InlineData("PersonSummary")>
    <InlineData("PersonSummary_Seltano")>
    Public Sub PersonSummaryShowsTheParticularsOnlyToSomeoneAllowed(page As String)
        Dim p = S.NewPerson(), stranger = S.NewPerson()
        ' With a birthday of 1 January, the age equals the current year minus 1990 on any day of
        ' the year, which is the value the expected list uses. The angle brackets in DisplayName
        ' are expected back encoded.
        S.Exec("UPDATE tblCtcPersons SET Title = 'Rev', DisplayName = 'Tan <Ah Kow>', BirthdayDD = '1', BirthdayMM = '1', BirthdayYY = '1990' WHERE PersonID = @p0", p.PersonID)
        S.Exec("UPDATE tblCtcRoles SET Tel1 = '61234567', Mobile = '91234567', AddrP1 = '12 Kent Road' WHERE RoleID = @p0", p.RoleID)
        S.Exec("INSERT INTO tblCtcMembership (PersonID, MemberNo, Status) VALUES (@p0, 'M-777', 'Active')", p.PersonID)
        ' Each entry splits at its only "=" into the field name and the field data.
        For Each kv In {"Marital Status=Married", "Occupation=Engineer", "Current School=Rivervale Primary", "Educational Level=Degree"}
            S.Exec("INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData) VALUES (@p0, @p1, @p2)", p.RoleID, kv.Split("="c)(0), kv.Split("="c)(1))
        Next
        ' The file id returned for the photo forms the thumbnail URL the page is expected to
        ' carry.
        Dim fileId = S.Photo(p)

        Dim html = S.GetPage(page & ".aspx?PID=" & p.PersonID, p.LoginID)
        For Each shown In {p.First, p.Last, CStr(Now.Year - 1990), "61234567", "91234567", p.Email, "12 Kent Road", "M-777", "Active",
                           "Married", "Engineer", "Rivervale Primary", "Degree", "ThumbnailAccess.aspx?fileid=" & fileId}
            Assert.Contains(shown, html)
        Next
        Assert.Matches("id=""lblTitle""[^>]*>Rev<", html)
        Assert.Matches("id=""DisplayName""[^>]*>Tan &lt;Ah Kow&gt;<", html)
        ' The same page opened by an unrelated person must carry the alert and must not contain
        ' even the first name.
        Dim refused = S.GetPage(page & ".aspx?PID=" & p.PersonID, stranger.LoginID)
        Assert.Contains(NoPermission, refused)
        Assert.DoesNotContain(p.First, refused)
    End Sub
End Class
