' The profile pages (MyProfile, MyProfile2, MyProfile_SOLNEZO, MyProfile_HOPE) opened by the signed-in person,
' and OnlineSignup_PRIBEVAN.
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Classes in the xUnit "Site" collection never run in parallel with one another.
''' </summary>
<Collection("Site")>
Public Class MyProfileTests
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
        ' The constructor runs before every test, since xUnit makes a new instance for each test.
        ' Mr is given 1 and Ms 2, which is what the save test's "first title of the list"
        ' expectation rests on.
        S.Lookup("Title", "Mr", 1) : S.Lookup("Title", "Ms", 2)
        S.Lookup("Countries", "Malaysia") : S.Lookup("Countries", "Singapore")
        ' The Cell template row is added only when none exists, so repeated construction never
        ' adds a duplicate.
        If CInt(S.Exec("SELECT COUNT(*) FROM tblCtcGroupTypeTemplate WHERE GroupType = 'Cell'")) = 0 Then
            S.Exec("INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('Cell', 1)")
        End If
    End Sub

    ''' <summary>
    ''' Profiled sets this to the name of the person's cell group, and the first theory looks for
    ''' "Cell: " followed by it. Each test has its own instance, so the value never carries over
    ''' between tests.
    ''' </summary>
    Private Group As String

    ''' <summary>Ms, born 1 Jan 1990, at 12 Kent Road Singapore, phones 61234567 / 91234567, member of a cell group (Group).</summary>
    Private Function Profiled(Optional member As Boolean = False) As Site.Person
        ' The "F" passed here is the value the first theory expects on the checked radio input.
        Dim p = S.NewPerson("F")
        S.Exec("UPDATE tblCtcPersons SET Title = 'Ms', BirthdayDD = '1', BirthdayMM = '1', BirthdayYY = '1990' WHERE PersonID = @p0", p.PersonID)
        ' Address holds two lines joined by CRLF, while AddrP1 holds only the first, so a page
        ' reading either column shows "12 Kent Road".
        S.Exec("UPDATE tblCtcRoles SET Address = @p1, AddrP1 = '12 Kent Road', Country = 'Singapore', PostalCode = '119000', Tel1 = '61234567', Mobile = '91234567' WHERE RoleID = @p0",
               p.RoleID, "12 Kent Road" & vbCrLf & "Kent Vale")
        ' The cell group is joined as "Member" with 1, not as leader.
        Dim g = S.NewGroup("Cell", "Member", 1)
        S.Join(p, g, "Member")
        Group = CStr(S.Exec("SELECT GroupName FROM tblCtcGroups WHERE GroupID = @p0", g))
        ' A membership row exists only when member is True, and its SalDate is what the HOPE tests
        ' read back.
        If member Then S.Exec("INSERT INTO tblCtcMembership (PersonID, MemberType, SalDate) VALUES (@p0, 'Member', '2001-02-03')", p.PersonID)
        Return p
    End Function

    ''' <summary>
    ''' Looks up the input by its id attribute and returns its decoded value, or "" when the input
    ''' or its value is absent.
    ''' </summary>
    Private Shared Function Value(html As String, id As String) As String
        Dim input = Regex.Match(html, "<input[^>]*id=""" & id & """[^>]*>").Value
        Return WebUtility.HtmlDecode(Regex.Match(input, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Builds a dictionary from alternating names and values, so F("txtTel1", "68889999") gives one
    ''' entry. A repeated name keeps its last value, and an odd count throws on kv(i + 1).
    ''' </summary>
    Private Shared Function F(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To kv.Length - 1 Step 2 : d(kv(i)) = kv(i + 1) : Next
        Return d
    End Function

    ''' <summary>
    ''' Reads one column of vwCtcPRoles for the person's role.
    ''' </summary>
    Private Function Person(p As Site.Person, column As String) As String
        Return CStr(S.Exec("SELECT " & column & " FROM vwCtcPRoles WHERE RoleID = @p0", p.RoleID))
    End Function

    <Theory>
    <InlineData("MyProfile.aspx")>
    <InlineData("MyProfile2.aspx")>
    <InlineData("MyProfile_SOLNEZO.aspx")>
    <InlineData("MyProfile_HOPE.aspx")>
    Public Sub OpenShowsTheProfileAndEditSaveStoresChanges(page As String)
        Dim p = Profiled()
        ' The angle brackets must come back encoded in lblDisplayName.
        S.Exec("UPDATE tblCtcPersons SET DisplayName = 'Tan <Ah Kow>' WHERE PersonID = @p0", p.PersonID)
        Dim html = S.GetPage(page, p.LoginID)
        Assert.Matches("id=""lblDisplayName""[^>]*>Tan &lt;Ah Kow&gt;<", html)
        Assert.Equal(p.First, Value(html, "txtFirstName"))
        Assert.Equal(p.Last, Value(html, "txtLastName"))
        ' The alternation accepts the checked radio whether value or checked is written first in
        ' the tag.
        Assert.Matches("<input[^>]*value=""F""[^>]*checked|<input[^>]*checked=""checked""[^>]*value=""F""", html)
        ' BirthdayMM '1' must show as "Jan".
        Assert.Equal("Jan", Value(html, "txtMonth"))
        Assert.Equal("1990", Value(html, "txtBirthdayYY"))
        Assert.Equal("Singapore", Value(html, "txtCountry"))
        For Each shown In {"12 Kent Road", "61234567", "91234567", p.Email, "Cell: " & Group}
            Assert.Contains(shown, WebUtility.HtmlDecode(html))
        Next

        ' Save is posted from the html that the Edit postback returned, so the edit-mode form is
        ' what the save submits.
        Dim edit = S.PostBack(page, html, p.LoginID, button:="btnEdit")
        ' The apostrophe in "O'Brien" must be stored intact; Country is not posted, and a later
        ' check shows it keeps its stored value.
        Dim saved = S.PostBack(page, edit, p.LoginID, button:="btnSave", fields:=F("txtLastName", "O'Brien", "txtTel1", "68889999", "rblTitle", "Mr"))
        Assert.Contains("alert('Record updated successfully.')", saved)
        Assert.Equal("O'Brien", Person(p, "LastName"))
        Assert.Equal("68889999", Person(p, "Tel1"))
        Assert.Equal("Mr", Person(p, "Title")) ' the first title of the list
        Assert.Equal("Singapore", Person(p, "Country")) ' kept though not touched
        ' Reopening the page must show the stored last name, not only the postback result.
        Assert.Equal("O'Brien", Value(S.GetPage(page, p.LoginID), "txtLastName"))
    End Sub

    <Theory>
    <InlineData("MyProfile.aspx")>
    <InlineData("MyProfile_SOLNEZO.aspx")>
    <InlineData("MyProfile_HOPE.aspx")>
    Public Sub AnotherPersonsProfileOpensOnlyForASecurityAdmin(page As String)
        ' The stranger has no security group and the admin has only "Security Admin"; the
        ' stranger's page must not contain even the first name.
        Dim p = Profiled(), stranger = S.NewPerson(), admin = S.NewPerson()
        S.SecGroup(admin, "Security Admin")
        Dim refused = S.GetPage(page & "?PID=" & p.PersonID, stranger.LoginID)
        Assert.Contains("alert('You do not have permission to view this record.')", refused)
        Assert.DoesNotContain(p.First, refused)
        Assert.Equal(p.First, Value(S.GetPage(page & "?PID=" & p.PersonID, admin.LoginID), "txtFirstName"))
    End Sub

    <Theory>
    <InlineData("MyProfile.aspx")>
    <InlineData("MyProfile2.aspx")>
    <InlineData("MyProfile_SOLNEZO.aspx")>
    <InlineData("MyProfile_HOPE.aspx")>
    Public Sub ABirthYearInTheFutureIsRefused(page As String)
        Dim p = Profiled(member:=True)
        Dim edit = S.PostBack(page, S.GetPage(page, p.LoginID), p.LoginID, button:="btnEdit")
        ' A year one past the current one is refused with a message that echoes it. The first name
        ' changed in the same post must not be stored either, so the whole save is rejected.
        Dim year = CStr(Now.Year + 1)
        Dim saved = S.PostBack(page, edit, p.LoginID, button:="btnSave", fields:=F("txtBirthdayYY", year, "txtFirstName", "Later"))
        Assert.Contains("WOW! You actually can predict that", saved)
        Assert.Contains("is born in Year " & year, saved)
        Assert.Equal("1990", Person(p, "BirthdayYY"))
        Assert.Equal(p.First, Person(p, "FirstName"))
    End Sub

    <Theory>
    <InlineData("MyProfile.aspx")>
    <InlineData("MyProfile_HOPE.aspx")>
    Public Sub AnEmptyBirthYearIsAcceptedAndOneThatIsNotANumberRefused(page As String)
        Dim p = Profiled(member:=True)
        Dim edit = S.PostBack(page, S.GetPage(page, p.LoginID), p.LoginID, button:="btnEdit")
        ' "19x5" is refused and nothing is stored. The second save, posted from the same edit page
        ' with an empty year, must succeed and store the new first name.
        Dim refused = S.PostBack(page, edit, p.LoginID, button:="btnSave", fields:=F("txtBirthdayYY", "19x5", "txtFirstName", "Later"))
        Assert.Contains("Invalid birthday year.", refused)
        Assert.Equal(p.First, Person(p, "FirstName"))
        Dim saved = S.PostBack(page, edit, p.LoginID, button:="btnSave", fields:=F("txtBirthdayYY", "", "txtFirstName", "Later"))
        Assert.Contains("alert('Record updated successfully.')", saved)
        Assert.Equal("Later", Person(p, "FirstName"))
    End Sub

    <Fact>
    Public Sub MyProfile2RefusesAPhoneThatIsNotEightDigitsFrom689()
        Dim p = Profiled()
        Dim edit = S.PostBack("MyProfile2.aspx", S.GetPage("MyProfile2.aspx", p.LoginID), p.LoginID, button:="btnEdit")
        ' "71234567" has eight digits but starts with 7, so it is refused and the stored Tel1
        ' stays unchanged.
        Dim saved = S.PostBack("MyProfile2.aspx", edit, p.LoginID, button:="btnSave", fields:=F("txtTel1", "71234567"))
        Assert.Contains("Invalid Tel 1 No.  (8 digits starting with 6, 8 or 9)", saved)
        Assert.Equal("61234567", Person(p, "Tel1"))
    End Sub

    <Theory>
    <InlineData("MyProfile.aspx")>
    <InlineData("MyProfile2.aspx")>
    <InlineData("MyProfile_SOLNEZO.aspx")>
    <InlineData("MyProfile_HOPE.aspx")>
    Public Sub CancelShowsTheStoredValuesAgain(page As String)
        Dim p = Profiled()
        Dim edit = S.PostBack(page, S.GetPage(page, p.LoginID), p.LoginID, button:="btnEdit")
        ' btnSave appears only in edit mode. After Cancel it must be gone, and the first name
        ' typed before cancelling must be neither shown nor stored.
        Assert.Contains("name=""btnSave""", edit)
        Dim cancelled = S.PostBack(page, edit, p.LoginID, button:="btnCancel", fields:=F("txtFirstName", "Changed"))
        Assert.Equal(p.First, Value(cancelled, "txtFirstName"))
        Assert.DoesNotContain("name=""btnSave""", cancelled)
        Assert.Equal(p.First, Person(p, "FirstName"))
    End Sub

    <Theory>
    <InlineData("MyProfile.aspx")>
    <InlineData("MyProfile2.aspx")>
    <InlineData("MyProfile_SOLNEZO.aspx")>
    <InlineData("MyProfile_HOPE.aspx")>
    Public Sub ChangingThePostalCodeFillsTheAddress(page As String)
        Dim p = Profiled(), code = S.NewPostalCode()
        Dim edit = S.PostBack(page, S.GetPage(page, p.LoginID), p.LoginID, button:="btnEdit")
        ' Posting with txtPostalCode as the event target runs that field's change handling without
        ' any button. The expected values end with a quote, so each must be a whole attribute
        ' value.
        Dim html = WebUtility.HtmlDecode(S.PostBack(page, edit, p.LoginID, target:="txtPostalCode", fields:=F("txtPostalCode", code, "ddlCountry", "Singapore")))
        Assert.Contains(code & " Orchard Road""", html)
        Assert.Contains("Tower " & code & """", html)
    End Sub

    <Theory>
    <InlineData("MyProfile.aspx")>
    <InlineData("MyProfile2.aspx")>
    <InlineData("MyProfile_SOLNEZO.aspx")>
    <InlineData("MyProfile_HOPE.aspx")>
    Public Sub UploadingAPhotoStoresItAndShowsItsThumbnail(page As String)
        Dim p = Profiled()
        ' These bytes are uploaded and must come back unchanged from the thumbnail URL, with the
        ' type image/png.
        Dim png As Byte() = {137, 80, 78, 71, 13, 10, 26, 10, 0, 0, 0, 13, 73, 72, 68, 82}
        ' No button is posted; the file on qafImgPhoto alone has to be stored.
        Dim html = S.PostBack(page, S.GetPage(page, p.LoginID), p.LoginID,
                              files:=New Dictionary(Of String, Tuple(Of String, Byte())) From {{"qafImgPhoto", Tuple.Create("me.png", png)}})
        ' The stored file is found through the role's InfoID in tblKBNuggetFiles; its id must
        ' appear both in the upload response and on a fresh page load.
        Dim fileId = S.Exec("SELECT NF.FileID FROM tblCtcRoles R INNER JOIN tblKBNuggetFiles NF ON NF.InfoID = R.InfoID WHERE R.RoleID = @p0", p.RoleID)
        Assert.NotNull(fileId)
        Assert.Contains("ThumbnailAccess.aspx?fileid=" & fileId, html)
        Assert.Contains("ThumbnailAccess.aspx?fileid=" & fileId, S.GetPage(page, p.LoginID))
        ' the image the page shows, its URL taken relative to the page
        Dim src = WebUtility.HtmlDecode(Regex.Match(html, "src=""([^""]*ThumbnailAccess\.aspx\?fileid=" & fileId & ")""").Groups(1).Value)
        ' The src found above is resolved against the page's own URL, so a relative path resolves
        ' the way a browser would resolve it.
        Dim image = S.Send(Net.Http.HttpMethod.Get, New Uri(New Uri(S.BaseUrl & page), src).ToString(), p.LoginID)
        Assert.Equal("image/png", image.Content.Headers.ContentType.MediaType)
        Assert.Equal(png, image.Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub HopeSaveStoresMembershipDatesOtherDetailsAndAMinistry()
        ' p is both a member and a cell leader; when p posts the ministry name, it exists only as
        ' a tag on another person.
        Dim p = Profiled(member:=True), other = S.NewPerson()
        S.Join(p, S.NewGroup("Cell", "Leader", 4), "Leader")
        Dim ministry = Site.Unique("Choir")
        S.Exec("INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (@p0, @p1)", other.RoleID, "Ministry\" & ministry)
        ' PID and LID both carry p's own PersonID.
        Dim url = "MyProfile_HOPE.aspx?PID=" & p.PersonID & "&LID=" & p.PersonID
        Dim html = S.GetPage(url, p.LoginID)
        Assert.Equal("2001-02-03", Value(html, "SalDate"))

        Dim edit = S.PostBack(url, html, p.LoginID, button:="btnEdit")
        ' Languages and skills arrive through hidden fields and are stored as tblCtcRoleData rows
        ' named "Languages" and "Skills".
        Dim saved = S.PostBack(url, edit, p.LoginID, button:="btnSave", fields:=F("SalDate", "2011-11-11",
                               "hfLang", "English (Fluent)", "hfSkills", "Music", "ddlMinistryName", ministry, "ddlMinistryRole", "Member"))
        Assert.Contains("alert('Record updated successfully.')", saved)
        Assert.Equal("2011-11-11", CDate(S.Exec("SELECT SalDate FROM tblCtcMembership WHERE PersonID = @p0", p.PersonID)).ToString("yyyy-MM-dd"))
        Dim data = S.Rows("SELECT FieldName, FieldData FROM tblCtcRoleData WHERE RoleID = @p0 ORDER BY FieldName", p.RoleID).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)) & "=" & CStr(r(1))).ToList()
        Assert.Contains("Languages=English (Fluent)", data)
        Assert.Contains("Skills=Music", data)
        ' The stored tag is "MINISTRY\" plus the ministry name plus the role in brackets, so a
        ' ministry <name> with role Member gives "MINISTRY\<name>(Member)"; exactly one such row
        ' must exist.
        Dim tag = "MINISTRY\" & ministry & "(Member)"
        Assert.Equal(1, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0 AND TagName = @p1", p.RoleID, tag)))
        ' Regex.Escape is needed because the tag holds a backslash and brackets; the cell right
        ' after the tag must show today's date in invariant "d MMM yyyy" form.
        Assert.Matches(Regex.Escape(tag) & "</td><td>" & Now.ToString("d MMM yyyy", Globalization.CultureInfo.InvariantCulture), WebUtility.HtmlDecode(saved)) ' the date it was added

        ' deleted straight away, on the page the Save returned
        Dim del = Regex.Match(WebUtility.HtmlDecode(saved), "__doPostBack\('(dgTag\$[^']*)'").Groups(1).Value
        ' The first dgTag postback target on the saved page is used; PostBackResponse returns the
        ' raw response, so the status can be checked before the body.
        Dim after = S.PostBackResponse(url, saved, p.LoginID, target:=del)
        Assert.Equal(HttpStatusCode.OK, after.StatusCode)
        Assert.DoesNotContain(tag, WebUtility.HtmlDecode(after.Content.ReadAsStringAsync().Result))
        Assert.Equal(0, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0 AND TagName = @p1", p.RoleID, tag)))
    End Sub

    <Fact>
    Public Sub HopeSaveInsertsTheMembershipRowForANonMember()
        Dim p = Profiled()
        Dim edit = S.PostBack("MyProfile_HOPE.aspx", S.GetPage("MyProfile_HOPE.aspx", p.LoginID), p.LoginID, button:="btnEdit")
        Dim saved = S.PostBack("MyProfile_HOPE.aspx", edit, p.LoginID, button:="btnSave", fields:=F("SalDate", "2012-12-12"))
        Assert.Contains("alert('Record updated successfully.')", saved)
        Assert.Equal("2012-12-12", CDate(S.Exec("SELECT SalDate FROM tblCtcMembership WHERE PersonID = @p0", p.PersonID)).ToString("yyyy-MM-dd"))
    End Sub

    <Fact>
    Public Sub HopeDeletesAMinistryTagWhenOpenedWithLID()
        Dim p = Profiled()
        ' The tag is put into tblCtcTagNames as well as on the role, and is then deleted through
        ' the first dgTag postback link on the LID page.
        Dim tag = "MINISTRY\" & Site.Unique("Ushers") & "(Member)"
        S.Exec("INSERT INTO tblCtcTagNames (TagName) VALUES (@p0)", tag)
        S.Exec("INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (@p0, @p1)", p.RoleID, tag)
        Dim url = "MyProfile_HOPE.aspx?PID=" & p.PersonID & "&LID=" & p.PersonID
        Dim html = S.GetPage(url, p.LoginID)
        Assert.Contains(tag, WebUtility.HtmlDecode(html))
        Dim del = Regex.Match(WebUtility.HtmlDecode(html), "__doPostBack\('(dgTag\$[^']*)'").Groups(1).Value
        Dim after = S.PostBack(url, html, p.LoginID, target:=del)
        Assert.DoesNotContain(tag, WebUtility.HtmlDecode(after))
        Assert.Equal(0, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0 AND TagName = @p1", p.RoleID, tag)))
    End Sub

    <Fact>
    Public Sub HopeAddsAndDeletesAFamilyRelation()
        Dim p = Profiled(), q = S.NewPerson()
        ' The angle brackets in the last name must be shown encoded in the relation table and
        ' never appear raw.
        S.Exec("UPDATE tblCtcPersons SET LastName = 'Tan <Jr>' WHERE PersonID = @p0", p.PersonID)
        Dim rel = Site.Unique("Aunt")
        ' RelSexA is the same "F" letter that p was created with.
        S.Exec("INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelationshipLevel) VALUES (@p0, @p1, 'F', 1)", rel & "/Nephew", rel)
        Dim edit = S.PostBack("MyProfile_HOPE.aspx", S.GetPage("MyProfile_HOPE.aspx", p.LoginID), p.LoginID, button:="btnEdit")
        ' The relation is posted by the option's value, which is found by matching the option's
        ' displayed text.
        Dim relValue = WebUtility.HtmlDecode(Regex.Match(edit, "<option[^>]*value=""([^""]*)""[^>]*>" & rel & "/Nephew</option>").Groups(1).Value)
        ' The related person is posted as "name (RoleID)" text.
        Dim added = S.PostBack("MyProfile_HOPE.aspx", edit, p.LoginID, button:="btnAdd",
                               fields:=F("FamilyACTBPerson", q.Name & " (" & q.RoleID & ")", "ddlRelation", relValue))
        Assert.Contains(">" & q.Name & "<", added)
        Assert.Contains("Tan &lt;Jr&gt; " & p.First & " <B>", added) ' the names shown as text
        Assert.DoesNotContain("<Jr>", added)
        ' Adding must leave exactly two relationship rows whose ends are both among p and q.
        Assert.Equal(2, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRelationships WHERE RoleID_A IN (@p0, @p1) AND RoleID_B IN (@p0, @p1)", p.RoleID, q.RoleID)))

        ' btnDelete is posted as the event target, not as a button.
        Dim deleted = S.PostBack("MyProfile_HOPE.aspx", added, p.LoginID, target:="btnDelete")
        Assert.DoesNotContain(">" & q.Name & "<", deleted)
        Assert.Equal(0, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRelationships WHERE RoleID_A IN (@p0, @p1)", p.RoleID, q.RoleID)))
    End Sub

    <Fact>
    Public Sub HopeRefusesAMembersNricWithAWrongCheckLetter()
        Dim p = Profiled(member:=True)
        Dim edit = S.PostBack("MyProfile_HOPE.aspx", S.GetPage("MyProfile_HOPE.aspx", p.LoginID), p.LoginID, button:="btnEdit")
        ' Nothing is saved: the first name posted with the refused NRIC and the stored EntityKey
        ' both stay as they were.
        Dim saved = S.PostBack("MyProfile_HOPE.aspx", edit, p.LoginID, button:="btnSave", fields:=F("txtNRIC", "S1234567A", "txtFirstName", "Nope"))
        Assert.Contains("Invalid NRIC. Please try again.", saved)
        Assert.Equal(p.First, Person(p, "FirstName"))
        Assert.Equal(p.Key, Person(p, "EntityKey"))
    End Sub

    <Fact>
    Public Sub SignupCreatesThePersonAddressAndLogin()
        ' 1000000 + Next(8999999) lies between 1000000 and 9999998, so the NRIC is always "S",
        ' seven digits and "Z". It is later looked up both as EntityKey and as the login's
        ' UserName.
        Dim nric = "S" & (1000000 + New Random().Next(8999999)) & "Z", last = Site.Unique("Lee")
        ' All three signup tests pass 0 as the login ID throughout.
        Dim html = S.GetPage("OnlineSignup_PRIBEVAN.aspx", 0)
        Dim saved = S.PostBack("OnlineSignup_PRIBEVAN.aspx", html, 0, button:="btnSave", fields:=F("rblTitle", "Mr", "txtFirstName", "Kai",
                               "txtMiddleName", "Ming", "txtLastName", last, "txtNRIC", nric, "rblSex", "M", "ddlBirthdayDD", "5", "ddlBirthdayMM", "6",
                               "txtBirthdayYY", "1985", "txtPostalCode", "119000", "txtAddrP1", "3 Dover Road", "txtTel1", "61112222",
                               "txtEmail1", "kai@example.com", "txtPwd", "pw1"),
                               files:=New Dictionary(Of String, Tuple(Of String, Byte())) From {{"qafImgPhoto", Tuple.Create("me.png", New Byte() {137, 80, 78, 71})}})
        Assert.Contains("alert('Signup successfully.')", saved)
        Dim row = S.Rows("SELECT PersonID, DisplayName, LoginID, FirstName FROM tblCtcPersons WHERE EntityKey = @p0", nric).Rows(0)
        ' DisplayName is the middle name and last name with nothing between them, so a last name L
        ' gives "Ming" & L; the first name is not part of it.
        Assert.Equal("Ming" & last, row("DisplayName"))
        Assert.Equal("3 Dover Road", S.Exec("SELECT AddrP1 FROM tblCtcRoles WHERE PersonID = @p0 AND PostalCode = '119000'", row("PersonID")))
        ' The upload named "me.png" is stored under the file name "Photo.png".
        Assert.Equal("Photo.png", S.Exec("SELECT UF.FileName FROM tblCtcRoles R INNER JOIN tblKBNuggetFiles NF ON NF.InfoID = R.InfoID " &
                                         "INNER JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID WHERE R.PersonID = @p0", row("PersonID")))
        Assert.Equal(nric, S.Exec("SELECT UserName FROM tblSecLogins WHERE LoginID = @p0", row("LoginID")))
    End Sub

    <Fact>
    Public Sub SignupFillsTheAddressFromThePostalCode()
        Dim code = S.NewPostalCode()
        Dim html = S.PostBack("OnlineSignup_PRIBEVAN.aspx", S.GetPage("OnlineSignup_PRIBEVAN.aspx", 0), 0, target:="txtPostalCode", fields:=F("txtPostalCode", code))
        ' From the postal code alone, AddrP1 gets "21" and AddrP3 and AddrP4 get text built from
        ' the code.
        Assert.Equal("21", Value(html, "txtAddrP1"))
        Assert.Equal(code & " Orchard Road", Value(html, "txtAddrP3"))
        Assert.Equal("Tower " & code, Value(html, "txtAddrP4"))
    End Sub

    <Fact>
    Public Sub SignupCancelHidesTheButtons()
        ' btnSave is present before Cancel, and afterwards neither button may be.
        Dim html = S.GetPage("OnlineSignup_PRIBEVAN.aspx", 0)
        Assert.Contains("name=""btnSave""", html)
        Dim cancelled = S.PostBack("OnlineSignup_PRIBEVAN.aspx", html, 0, button:="btnCancel")
        Assert.DoesNotContain("name=""btnSave""", cancelled)
        Assert.DoesNotContain("name=""btnCancel""", cancelled)
    End Sub
End Class
