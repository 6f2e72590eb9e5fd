' JSON.ashx, called as the pages' scripts call it: Action and the JSON "data" form field, the LoginID cookie.
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' xUnit gives every test class in the "Site" collection the same Site instance and never runs them
''' in parallel, so rows one test adds stay visible to the others.
''' </summary>
<Collection("Site")>
Public Class JsonHandlerTests
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
    End Sub

    ''' <summary>The rows of a successful answer's RetData.Tbl.</summary>
    Private Shared Function Tbl(d As Object) As Object()
        ' The failure text carries RetVal and RetMsg, so a refused call shows its reason instead
        ' of failing later on a missing Tbl.
        Assert.True(0 = d("RetVal"), "RetVal " & d("RetVal") & ": " & d("RetMsg"))
        Return d("RetData")("Tbl")
    End Function

    Private Shared Function Col(d As Object, name As String) As List(Of String)
        ' Every cell goes through CStr, so tests compare IDs as strings, as CStr(parent) below.
        Return Tbl(d).Select(Function(r) CStr(r(name))).ToList()
    End Function

    Private Shared Function JS(o As Object) As String
        Return New JavaScriptSerializer().Serialize(o)
    End Function

    Private Function Details(ParamArray pairs() As String) As String
        Dim l As New List(Of Object)
        ' Pairs are read two at a time, for example ("FirstName", "Bea") gives
        ' [{"FieldName":"FirstName","FieldData":"Bea"}]; an odd count of arguments throws on the
        ' last pairs(i + 1).
        For i = 0 To pairs.Length - 1 Step 2 : l.Add(New With {.FieldName = pairs(i), .FieldData = pairs(i + 1)}) : Next
        Return JS(l)
    End Function

    <Fact>
    Public Sub GetGroupsListsAllOfATypeAndTheChildrenOfAParent()
        Dim type = Site.Unique("Type")
        ' Parent and child share a fresh type that no other test uses, while other is a Cell
        ' group, so the type filter can be told apart from the full list.
        Dim parent = S.NewGroup(type, "Leader", 4), child = S.NewGroup(type, "Leader", 4), other = S.NewGroup("Cell", "Leader", 4)
        Dim parentName = CStr(S.Exec("SELECT GroupName FROM tblCtcGroups WHERE GroupID = @p0", parent))
        S.Exec("INSERT INTO tblCtcGroupsLayout (ParentGroupID, ChildGroupID, Matrix) VALUES (@p0, @p1, 1)", parent, child)
        ' ChildLabel starts with "Church/" and the parent's name, and the assertion below expects
        ' SubChildLabel to be what is left after that, "/East".
        S.Exec("INSERT INTO tblCtcGroupHierarchy (ParentGroupID, ChildGroupID, ChildLabel) VALUES (@p0, @p1, @p2)", parent, child, "Church/" & parentName & "/East")

        ' With empty data every group is listed, of any type.
        Dim all = Col(S.Json("GetGroups", "{}", 0), "GroupID")
        Assert.Contains(CStr(parent), all) : Assert.Contains(CStr(other), all)
        ' Only the type is given, so exactly this test's two groups must come back, the parent
        ' before the child.
        Assert.Equal({CStr(parent), CStr(child)}, Col(S.Json("GetGroups", JS(New With {.GroupType = type}), 0), "GroupID"))
        Dim kids = Tbl(S.Json("GetGroups", JS(New With {.GroupType = type, .ParentGroupID = parent}), 0))
        Assert.Equal(1, kids.Length)
        Assert.Equal(child, CInt(kids(0)("GroupID")))
        Assert.Equal("/East", kids(0)("SubChildLabel"))
    End Sub

    <Fact>
    Public Sub LookupListsComeInTheirOrder()
        ' The unique suffix marks this test's rows, and the filter in order keeps only those,
        ' whatever other lookup rows the shared database holds.
        Dim u = Site.Unique("")
        ' Zed is inserted before Abc and neither has a DispOrder, so only sorting by description
        ' can put Abc first, as asserted for GenNationality and GenCountries.
        For Each cat In {"Nationality", "Countries"}
            S.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (@p0, @p1, @p1)", cat, "Zed" & u)
            S.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (@p0, @p1, @p1)", cat, "Abc" & u)
        Next
        ' Here DispOrder puts Zed (1) before Abc (2), against the alphabet, so GetMaStats must
        ' follow DispOrder.
        S.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MaritalStatus', @p0, @p0, 1)", "Zed" & u)
        S.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MaritalStatus', @p0, @p0, 2)", "Abc" & u)
        Dim ministry = Site.Unique("Choir")
        S.NewGroup("Ministry", "Member", 1, ministry)

        ' These lookup actions are called with no data and login 0.
        Dim order = Function(action As String) Col(S.Json(action, Nothing, 0), "Description").Where(Function(x) x.EndsWith(u)).ToArray()
        Assert.Equal({"Abc" & u, "Zed" & u}, order("GenNationality"))
        Assert.Equal({"Abc" & u, "Zed" & u}, order("GenCountries"))
        Assert.Equal({"Zed" & u, "Abc" & u}, order("GetMaStats"))
        Assert.Contains(ministry, Col(S.Json("GenMinistry", Nothing, 0), "GroupName"))
    End Sub

    <Fact>
    Public Sub GetRolesListsMemberRolesAndGetRoles2AllRoles()
        Dim g = S.NewGroup("Cell", "Leader", 4)
        ' The group was made with the Leader role and Member is added, so GetRoles gives only
        ' Member and GetRoles2 both; the latter is sorted here since its order is not asserted.
        S.AddRole(g, "Member", 1)
        Dim data = JS(New With {.GroupID = g})
        Assert.Equal({"Member"}, Col(S.Json("GetRoles", data, 0), "RoleName"))
        Assert.Equal({"Leader", "Member"}, Col(S.Json("GetRoles2", data, 0), "RoleName").OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub GetProfileGivesRoleDataMaritalStatusCongregationAndPhoto()
        Dim p = S.NewPerson()
        ' Each tblCtcRoleData row of the role must come back as a column of the profile row named
        ' by its FieldName.
        S.Exec("INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData) VALUES (@p0, 'Nationality', 'Singaporean')", p.RoleID)
        S.Exec("INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData) VALUES (@p0, 'Profession', 'Teacher')", p.RoleID)
        S.Exec("INSERT INTO tblCtcMembership (PersonID, MaStat) VALUES (@p0, 'Married')", p.PersonID)
        Dim cong = S.NewGroup("Congregation", "Member", 1), zone = S.NewGroup("Zone", "Member", 1)
        ' The person belongs to both groups: without GrpType the profile's TagName is the
        ' congregation's, and with GrpType "Zone" it is the zone's.
        S.Join(p, cong, "Member") : S.Join(p, zone, "Member")
        Dim fileId = S.Photo(p)

        ' No data and the person's own login give that person's own profile.
        Dim row = Tbl(S.Json("GetProfile", Nothing, p.LoginID))(0)
        Assert.Equal(p.Name, row("DisplayName"))
        Assert.Equal(p.Key, row("EntityKey"))
        Assert.Equal("Singaporean", row("Nationality"))
        Assert.Equal("Teacher", row("Profession"))
        Assert.Equal("Married", row("MaStat"))
        Assert.Equal(S.TagOf(cong, "Member"), row("TagName"))
        Assert.Equal(fileId, CInt(row("FileID")))
        Dim zoneRow = Tbl(S.Json("GetProfile", JS(New With {.PID = p.PersonID, .GrpType = "Zone"}), p.LoginID))(0)
        Assert.Equal(S.TagOf(zone, "Member"), zoneRow("TagName"))
    End Sub

    <Fact>
    Public Sub GetProfileHidesTheEntityKeyUnlessSelfOrSecurityAdmin()
        Dim p = S.NewPerson(), stranger = S.NewPerson(), admin = S.NewPerson()
        S.SecGroup(admin, "Security Admin")
        Dim data = JS(New With {.PID = p.PersonID})
        ' This action hides the key even from the person it belongs to.
        Dim hidden = JS(S.Json("GetProfileHideEntityKey", data, p.LoginID))
        Assert.Contains(p.Name, hidden) : Assert.DoesNotContain(p.Key, hidden)
        Assert.Contains(p.Key, JS(S.Json("GetProfileHideEntityKeyIfNotSelfOrAdmin", data, p.LoginID)))
        Assert.Contains(p.Key, JS(S.Json("GetProfileHideEntityKeyIfNotSelfOrAdmin", data, admin.LoginID)))
        Dim forStranger = JS(S.Json("GetProfileHideEntityKeyIfNotSelfOrAdmin", data, stranger.LoginID))
        Assert.Contains(p.Name, forStranger) : Assert.DoesNotContain(p.Key, forStranger)
        ' the unrestricted profile: self or admin only
        Assert.Contains(p.Key, JS(S.Json("GetProfile", data, admin.LoginID)))
        ' A stranger asking for the unrestricted profile is refused, and the key appears nowhere
        ' in the answer.
        Dim refused = S.Json("GetProfile", data, stranger.LoginID)
        Assert.NotEqual(0, CInt(refused("RetVal"))) : Assert.DoesNotContain(p.Key, JS(refused))
    End Sub

    <Fact>
    Public Sub UpdateProfileUpdatesAnExistingPerson()
        Dim p = S.NewPerson()
        Dim cong = S.NewGroup("Congregation", "Member", 1)
        ' CongregationName takes a role tag, which must end up as a tblCtcRoleTags row of the
        ' person's role.
        Dim d = S.Json("UpdateProfile", "{""Details"":" & Details("FirstName", "Bea", "LastName", "Lim", "DisplayName", "Lim Bea",
                        "AddrP1", "9 Hill Road", "MaStat", "Single", "CongregationName", S.TagOf(cong, "Member")) & "}", p.LoginID)
        Assert.Equal("Profile updated! Thank you.", d("RetMsg"))
        Dim row = S.Rows("SELECT FirstName, LastName, DisplayName FROM tblCtcPersons WHERE PersonID = @p0", p.PersonID).Rows(0)
        Assert.Equal({"Bea", "Lim", "Lim Bea"}, {row(0), row(1), row(2)})
        Assert.Equal("9 Hill Road", S.Exec("SELECT AddrP1 FROM tblCtcRoles WHERE RoleID = @p0", p.RoleID))
        Assert.Equal("Single", S.Exec("SELECT MaStat FROM tblCtcMembership WHERE PersonID = @p0", p.PersonID))
        Assert.Equal(1, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0 AND TagName = @p1", p.RoleID, S.TagOf(cong, "Member"))))

        Dim stranger = S.NewPerson()
        ' A stranger sends p's PersonID; besides the refusal, both the person and role columns
        ' must be left as they were.
        Dim refused = S.Json("UpdateProfile", "{""PID"":" & p.PersonID & ",""Details"":" & Details("FirstName", "Taken", "AddrP1", "Elsewhere") & "}", stranger.LoginID)
        Assert.NotEqual(0, CInt(refused("RetVal")))
        Assert.Equal("Bea", S.Exec("SELECT FirstName FROM tblCtcPersons WHERE PersonID = @p0", p.PersonID))
        Assert.Equal("9 Hill Road", S.Exec("SELECT AddrP1 FROM tblCtcRoles WHERE RoleID = @p0", p.RoleID))
    End Sub

    <Fact>
    Public Sub UpdateProfileSignsUpANewPersonOnceForAnEntityKey()
        Dim key = Site.Unique("S"), last = Site.Unique("Goh")
        Dim cong = S.NewGroup("Congregation", "Member", 1)
        ' With login 0 and an EntityKey, UpdateProfile signs someone up: the checks below expect a
        ' person with that key, a login whose UserName is the key, a role holding Email1, a
        ' membership row and the congregation tag.
        Dim data = "{""Details"":" & Details("EntityKey", key, "FirstName", "Wei", "LastName", last, "DisplayName", last & " Wei", "Email1", "wei@example.com",
                                             "pwd", "secret", "Confirmpwd", "secret", "MaStat", "Single", "CongregationName", S.TagOf(cong, "Member")) & "}"
        Assert.Equal("Profile updated! Thank you.", S.Json("UpdateProfile", data, 0)("RetMsg"))

        Dim person = S.Rows("SELECT PersonID, LoginID FROM tblCtcPersons WHERE EntityKey = @p0", key).Rows(0)
        Assert.Equal(key, S.Exec("SELECT UserName FROM tblSecLogins WHERE LoginID = @p0", person("LoginID")))
        Dim roleId = S.Exec("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p0 AND Email1 = 'wei@example.com'", person("PersonID"))
        Assert.NotNull(roleId)
        Assert.Equal("Single", S.Exec("SELECT MaStat FROM tblCtcMembership WHERE PersonID = @p0", person("PersonID")))
        Assert.Equal(S.TagOf(cong, "Member"), S.Exec("SELECT TagName FROM tblCtcRoleTags WHERE RoleID = @p0", roleId))

        ' The same sign-up sent again is refused with "Error updating" and makes no second person
        ' for the key.
        Dim again = S.Json("UpdateProfile", data, 0)
        Assert.Equal("Error updating", again("RetMsg"))
        Assert.Equal(1, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcPersons WHERE EntityKey = @p0", key)))
    End Sub

    <Fact>
    Public Sub UpdateOtherDetailsInsertsThenUpdatesRoleData()
        Dim p = S.NewPerson()
        ' Each call sends Nationality with the given value and Schools as NUS, as the signed-in
        ' person.
        Dim send = Function(v As String) S.Json("UpdateOtherDetails", "{""OtherDetails"":" & Details("Nationality", v, "Schools", "NUS") & "}", p.LoginID)
        Assert.Equal(0, CInt(send("Singaporean")("RetVal")))
        Assert.Equal(0, CInt(send("Malaysian")("RetVal")))
        ' After two calls there must be two rows, not three: the second call updated Nationality
        ' instead of adding another.
        Dim t = S.Rows("SELECT FieldName, FieldData FROM tblCtcRoleData WHERE RoleID = @p0 ORDER BY FieldName", p.RoleID)
        Assert.Equal({"Nationality=Malaysian", "Schools=NUS"}, t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)) & "=" & CStr(r(1))))
        ' A stranger naming p's PersonID is refused and p's Nationality stays Malaysian.
        Dim refused = S.Json("UpdateOtherDetails", "{""PID"":" & p.PersonID & ",""OtherDetails"":" & Details("Nationality", "Taken") & "}", S.NewPerson().LoginID)
        Assert.NotEqual(0, CInt(refused("RetVal")))
        Assert.Equal("Malaysian", S.Exec("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'Nationality'", p.RoleID))
    End Sub

    Private Function NewRelation(sexA As String) As Integer
        Dim name = Site.Unique("Rel")
        ' RelationshipAB holds both directions split by a slash and RelKeyAB the A side; the
        ' returned ID is what GetRelationSetup lists as RelLookUpID.
        Return S.Insert("INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelSexA, RelKeyAB, RelationshipLevel) VALUES (@p0, @p1, @p2, 1)",
                        name & "A/" & name & "B", sexA, name & "A")
    End Function

    <Fact>
    Public Sub GetRelationSetupListsRelationsForThePersonsSex()
        ' The person is female, so only relations set up with RelSexA "F" should be offered.
        Dim p = S.NewPerson("F")
        Dim forWomen = NewRelation("F"), forMen = NewRelation("M")
        Dim ids = Col(S.Json("GetRelationSetup", Nothing, p.LoginID), "RelLookUpID")
        Assert.Contains(CStr(forWomen), ids) : Assert.DoesNotContain(CStr(forMen), ids)
    End Sub

    <Fact>
    Public Sub SaveRelationAddsAFamilyRelationAndRefusesBadOnes()
        Dim p = S.NewPerson(), q = S.NewPerson()
        Dim rel = NewRelation("M")
        ' The RoleID field is sent as the contact picker's text, "DisplayName (RoleID)", from
        ' which the handler takes the role.
        Dim save = Function(who As Site.Person, relId As String) S.Json("SaveRelation", JS(New With {.RoleID = who.Name & " (" & who.RoleID & ")", .RelationID = relId}), p.LoginID)
        Assert.Equal(0, CInt(save(q, CStr(rel))("RetVal")))
        Assert.Contains(q.Name, Col(S.Json("GetFamilyRelationship", Nothing, p.LoginID), "RoleA"))

        ' Each refusal has its own message: a repeat of an existing relation, a relation to
        ' oneself, a missing relation, and a role number of 0.
        Assert.Equal("Relationship Exist", save(q, CStr(rel))("RetMsg"))
        Assert.Equal("You cannot create relationship to your self", save(p, CStr(rel))("RetMsg"))
        Assert.Equal("Relation Required", save(S.NewPerson(), "")("RetMsg"))
        Assert.Equal("Person Required", S.Json("SaveRelation", JS(New With {.RoleID = "Nobody (0)", .RelationID = rel}), p.LoginID)("RetMsg"))
    End Sub

    <Fact>
    Public Sub DeleteRelationRemovesItByLinkID()
        Dim p = S.NewPerson(), q = S.NewPerson()
        ' Two rows, one in each direction, share one LinkID, taken from the first row's own
        ' RelationshipID.
        Dim link = S.Insert("INSERT INTO tblCtcRelationships (RoleID_A, RoleID_B, RelKeyAB) VALUES (@p0, @p1, 'Brother')", q.RoleID, p.RoleID)
        S.Exec("UPDATE tblCtcRelationships SET LinkID = @p0 WHERE RelationshipID = @p0", link)
        S.Exec("INSERT INTO tblCtcRelationships (LinkID, RoleID_A, RoleID_B, RelKeyAB) VALUES (@p0, @p1, @p2, 'Brother')", link, p.RoleID, q.RoleID)
        ' A third person who is party to neither row is refused, and both rows remain.
        Assert.NotEqual(0, CInt(S.Json("DeleteRelation", JS(New With {.LinkID = link}), S.NewPerson().LoginID)("RetVal")))
        Assert.Equal(2, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRelationships WHERE LinkID = @p0", link)))
        ' p is party to the link, so both rows go; deleting the same link again finds nothing and
        ' answers the error message.
        Assert.Equal(0, CInt(S.Json("DeleteRelation", JS(New With {.LinkID = link}), p.LoginID)("RetVal")))
        Assert.Equal(0, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRelationships WHERE LinkID = @p0", link)))
        Assert.Equal("Error in deleting records into tblCtcRelationships.", S.Json("DeleteRelation", JS(New With {.LinkID = link}), p.LoginID)("RetMsg"))
    End Sub

    <Fact>
    Public Sub UpdateRoleTagAddsATagOnceAndDeleteRoleTagRemovesIt()
        Dim p = S.NewPerson()
        Dim tag = S.TagOf(S.NewGroup("Ministry", "Member", 1), "Member")
        Dim data = JS(New With {.Tagname = tag})
        ' The tag is sent under the key Tagname here, but as TagName to DeleteRoleTag.
        Assert.Equal(0, CInt(S.Json("UpdateRoleTag", data, p.LoginID)("RetVal")))
        Assert.Equal(1, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0 AND TagName = @p1", p.RoleID, tag)))
        ' Adding the same tag twice is refused with a message and no second row.
        Assert.Equal("You are already in that role.", S.Json("UpdateRoleTag", data, p.LoginID)("RetMsg"))

        Assert.Equal(0, CInt(S.Json("DeleteRoleTag", JS(New With {.TagName = tag}), p.LoginID)("RetVal")))
        Assert.Equal(0, CInt(S.Exec("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", p.RoleID)))
    End Sub

    <Fact>
    Public Sub GetTagnameByRoleIDListsTagsWithAndWithoutTheLabelMask()
        Dim p = S.NewPerson()
        Dim g = S.NewGroup("Ministry", "Member", 1)
        Dim tag = S.TagOf(g, "Member")
        S.Join(p, g, "Member")
        Assert.Equal({tag}, Col(S.Json("GetTagnameByRoleID", Nothing, p.LoginID), "TagName"))
        ' A TagNameMask lookup row switches on the masked form: TagName becomes the group name
        ' plus " (Member)" and the full tag moves to FullTagName; Finally removes the row so later
        ' tests on the shared site see plain tags.
        S.Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES ('TagNameMask', '1', 'on')")
        Try
            Dim row = Tbl(S.Json("GetTagnameByRoleID", Nothing, p.LoginID)).Single()
            Assert.Equal(S.Exec("SELECT GroupName FROM tblCtcGroups WHERE GroupID = @p0", g) & " (Member)", row("TagName"))
            Assert.Equal(tag, row("FullTagName"))
        Finally
            S.Exec("DELETE FROM tblCtcLookup WHERE LookupCat = 'TagNameMask'")
        End Try
    End Sub

    <Fact>
    Public Sub UserAutoCompleteFindsNamesWhateverTheCase()
        Dim token = Site.Unique("Qx")
        ' Three people share a last name made from a fresh token, so only they can match the
        ' search.
        For i = 1 To 3 : S.NewPerson(last:=token & "son") : Next
        ' The search text is upper case, so a match proves case does not matter, and NoOfRows caps
        ' the three matches at two.
        Dim rows = Tbl(S.Json("UserAutoComplete", JS(New With {.SearchTxt = token.ToUpper(), .NoOfRows = 2}), 0))
        Assert.Equal(2, rows.Length)
        Assert.All(rows, Sub(r) Assert.StartsWith(token & "son ", CStr(r("DisplayName"))))
    End Sub

    <Fact>
    Public Sub GetAddressFromPostalCodeFillsTheAddressLines()
        Dim code = S.NewPostalCode()
        Dim d = S.Json("GetAddressFromPostalCode", JS(New With {.Country = "Singapore", .PostalCode = code}), 0)
        ' RetData may arrive either as a JSON string or already as an object; both are turned into
        ' the same dictionary.
        Dim addr = If(TypeOf d("RetData") Is String, New JavaScriptSerializer().DeserializeObject(d("RetData")), d("RetData"))
        ' AddrP2 is expected to be empty, and the other lines carry the fresh postal code.
        Assert.Equal({"21", "", code & " Orchard Road", "Tower " & code}, {addr("AddrP1"), addr("AddrP2"), addr("AddrP3"), addr("AddrP4")})
    End Sub

    <Fact>
    Public Sub SaveAttachmentStoresThePostedFileInThePersonsNugget()
        Dim p = S.NewPerson()
        ' A multipart body carries Action as a form field and the file itself, which S.Json's data
        ' field cannot carry.
        Dim mp As New Net.Http.MultipartFormDataContent()
        mp.Add(New Net.Http.StringContent("SaveAttachment"), "Action")
        mp.Add(New Net.Http.ByteArrayContent({1, 2, 3, 4}), "file", "notes.txt")
        Dim body = S.Send(Net.Http.HttpMethod.Post, "JSON.ashx", p.LoginID, mp).Content.ReadAsStringAsync().Result
        ' The answer comes wrapped in a "d" member.
        Dim d = New JavaScriptSerializer().DeserializeObject(body)("d")
        Assert.True(0 = d("RetVal"), body)
        ' The FileID is taken as the first run of digits in the serialized RetData.
        Dim fileId = CInt(Text.RegularExpressions.Regex.Match(JS(d("RetData")), "\d+").Value)
        Assert.Equal("notes.txt", S.Exec("SELECT FileName FROM tblKBUploadFiles WHERE FileID = @p0", fileId))
        ' The file must be linked to the nugget whose InfoID is stored on the person's role.
        Assert.Equal(1, CInt(S.Exec("SELECT COUNT(*) FROM tblKBNuggetFiles NF INNER JOIN tblCtcRoles R ON R.InfoID = NF.InfoID WHERE R.RoleID = @p0 AND NF.FileID = @p1", p.RoleID, fileId)))
    End Sub

    <Fact>
    Public Sub DataThatIsNotJsonAnswersBadInput()
        ' Data that is not valid JSON must give RetVal 3, whoever is signed in.
        Assert.Equal(3, CInt(S.Json("GetRoles", "{GroupID: oops", S.NewPerson().LoginID)("RetVal")))
    End Sub
End Class
