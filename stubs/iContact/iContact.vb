' Stand-in for the host application's iContact library (its contacts: persons, roles, relations, addresses, mail).
' Works on the stand-in database with parameterised SQL. Persons are rows of tblCtcPersons; a person's roles are rows
' of tblCtcRoles, the personal role being the one without an Organisation. The arguments the pages leave as Nothing
' are passed over; update calls return > 0 on success and otherwise put the reason into their last argument.
Imports System.Configuration
Imports System.Net.Configuration
Imports System.Net.Mail

Public Module iContact

    ''' <summary>The kinds of access the pages ask for; the stand-in grants them all by one rule (HavePersonPermission).</summary>
    Public Enum Permission
        Read = 1
        ReadOnlyAssigned
        Update
        Add
        Edit
        View
        ViewDetail
    End Enum

#Region "Current person and permission"

    ''' <summary>True when the signed-in login is the person's own login or a security admin (dbo.fnCtc_IsSelfOrSecurityAdmin).</summary>
    Public Function HavePersonPermission(PersonID As Integer, Perm As Permission) As Boolean
        Return ScalarInt("SELECT dbo.fnCtc_IsSelfOrSecurityAdmin(@LoginID, @PersonID)", "@LoginID", IGWebAppSecure.Main.GetCurrentLoginID(), "@PersonID", PersonID) <> 0
    End Function

    Public Function GetCurrentPersonID() As Integer
        Return IGWebAppSecure.Main.GetCurrentEntityID()
    End Function

    ''' <summary>The signed-in person's personal role; 0 when none.</summary>
    Public Function GetCurrentRoleID(PickerType As iContactPickerTextBox.PickerType) As Integer
        Return GetPersonalRoleID(GetCurrentPersonID())
    End Function

    ''' <summary>The PersonID a role belongs to; 0 when the role does not exist.</summary>
    Public Function GetPersonID(RoleID As Integer) As Integer
        Return ScalarInt("SELECT PersonID FROM tblCtcRoles WHERE RoleID = @RoleID", "@RoleID", RoleID)
    End Function

    ''' <summary>The person's personal role (lowest RoleID without Organisation); 0 (and ErrMsg) when none.</summary>
    Public Function GetPersonalRoleID(PersonID As Integer, Optional ByRef ErrMsg As String = Nothing) As Integer
        GetPersonalRoleID = PersonalRole("RoleID", PersonID)
        If GetPersonalRoleID = 0 Then ErrMsg = "No personal role found for person " & PersonID & "."
    End Function

    ''' <summary>The InfoID (knowledge-base nugget holding the photo) of the person's personal role; 0 when none.</summary>
    Public Function GetPersonInfoID(PersonID As Integer, Optional ErrMsg As Object = Nothing) As Integer
        Return PersonalRole("InfoID", PersonID)
    End Function

    Private Function PersonalRole(Column As String, PersonID As Integer) As Integer
        Return ScalarInt("SELECT TOP 1 " & Column & " FROM tblCtcRoles WHERE PersonID = @PersonID AND LEN(ISNULL(Organisation, '')) = 0 ORDER BY RoleID", "@PersonID", PersonID)
    End Function

#End Region

#Region "Reading persons and roles (a NULL column gives """")"

    ''' <summary>Reads a person into the ByRef arguments; 1, or 0 with ErrMsg when there is no such person.</summary>
    Public Function GetPersonDetails2(PersonID As Integer, ByRef Title As String, ByRef FirstName As String, ByRef MiddleName As String,
                                      ByRef LastName As String, ByRef Suffix As String, ByRef DisplayName As String, ByRef Sex As String,
                                      ByRef BirthdayDD As String, ByRef BirthdayMM As String, ByRef BirthdayYY As String,
                                      Optional EstBirthdayYY As Object = Nothing, Optional ByRef LoginID As String = Nothing,
                                      Optional Remarks As Object = Nothing, Optional EntityType As Object = Nothing,
                                      Optional CreatedDate As Object = Nothing, Optional ModifiedDate As Object = Nothing,
                                      Optional ByRef OtherName As String = Nothing, Optional ByRef EntityKey As String = Nothing,
                                      Optional EntityKeyType As Object = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Dim P As Dictionary(Of String, String) = ReadRow("SELECT * FROM tblCtcPersons WHERE PersonID = @PersonID", "@PersonID", PersonID)
        If P Is Nothing Then ErrMsg = "Person " & PersonID & " not found." : Return 0
        Title = P("Title") : FirstName = P("FirstName") : MiddleName = P("MiddleName") : LastName = P("LastName") : Suffix = P("Suffix")
        DisplayName = P("DisplayName") : Sex = P("Sex") : BirthdayDD = P("BirthdayDD") : BirthdayMM = P("BirthdayMM") : BirthdayYY = P("BirthdayYY")
        LoginID = P("LoginID") : OtherName = P("OtherName") : EntityKey = P("EntityKey")
        Return 1
    End Function

    ''' <summary>Reads a role (with its person's LoginID) into the ByRef arguments, the address as AddrP1 to AddrP4 and as one text; 1, or 0 when there is no such role.</summary>
    Public Function GetRoleDetails2(RoleID As Integer, PersonID As Object, Title As Object, FirstName As Object, MiddleName As Object,
                                    LastName As Object, Suffix As Object, DisplayName As Object, Sex As Object, BirthdayDD As Object,
                                    BirthdayMM As Object, BirthdayYY As Object, ByRef LoginID As String,
                                    Organisation As Object, Designation As Object, Department As Object,
                                    ByRef AddrP1 As String, ByRef AddrP2 As String, ByRef AddrP3 As String, ByRef AddrP4 As String, AddrP5 As Object,
                                    ByRef City As String, ByRef State As String, ByRef Country As String, ByRef PostalCode As String,
                                    ByRef Tel1 As String, ByRef Tel2 As String, ByRef Fax As String, ByRef Mobile As String,
                                    ByRef Email1 As String, ByRef Email2 As String, Website1 As Object, Website2 As Object,
                                    ByRef Address As String, InfoID As Object, EntityKey As Object, OtherName As Object,
                                    Remarks As Object, ErrMsg As Object) As Integer
        Dim R As Dictionary(Of String, String) = ReadRow("SELECT * FROM vwCtcPRoles WHERE RoleID = @RoleID", "@RoleID", RoleID)
        If R Is Nothing Then Return 0
        LoginID = R("LoginID") : AddrP1 = R("AddrP1") : AddrP2 = R("AddrP2") : AddrP3 = R("AddrP3") : AddrP4 = R("AddrP4") : Address = R("Address")
        City = R("City") : State = R("State") : Country = R("Country") : PostalCode = R("PostalCode")
        Tel1 = R("Tel1") : Tel2 = R("Tel2") : Fax = R("Fax") : Mobile = R("Mobile") : Email1 = R("Email1") : Email2 = R("Email2")
        Return 1
    End Function

    ''' <summary>GetRoleDetails2 with the address as one text (17th place).</summary>
    Public Function GetRoleDetails(RoleID As Integer, Optional PersonID As Object = Nothing, Optional Title As Object = Nothing,
                                   Optional FirstName As Object = Nothing, Optional MiddleName As Object = Nothing,
                                   Optional LastName As Object = Nothing, Optional Suffix As Object = Nothing,
                                   Optional DisplayName As Object = Nothing, Optional Sex As Object = Nothing,
                                   Optional BirthdayDD As Object = Nothing, Optional BirthdayMM As Object = Nothing,
                                   Optional BirthdayYY As Object = Nothing, Optional ByRef LoginID As String = Nothing,
                                   Optional Organisation As Object = Nothing, Optional Designation As Object = Nothing,
                                   Optional Department As Object = Nothing, Optional ByRef Address As String = Nothing,
                                   Optional ByRef City As String = Nothing, Optional ByRef State As String = Nothing,
                                   Optional ByRef Country As String = Nothing, Optional ByRef PostalCode As String = Nothing,
                                   Optional ByRef Tel1 As String = Nothing, Optional ByRef Tel2 As String = Nothing,
                                   Optional ByRef Fax As String = Nothing, Optional ByRef Mobile As String = Nothing,
                                   Optional ByRef Email1 As String = Nothing, Optional ByRef Email2 As String = Nothing) As Integer
        Return GetRoleDetails2(RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, LoginID,
                               Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, City, State, Country, PostalCode,
                               Tel1, Tel2, Fax, Mobile, Email1, Email2, Nothing, Nothing, Address, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

#End Region

#Region "Updating persons and roles (through iContact2)"

    ''' <summary>
    ''' Inserts a row into Table (KeyColumn Nothing; returns its identity) or updates the row whose KeyColumn is Key
    ''' (returns the rows changed; 1 when there is nothing to set). ColVals are column/value pairs; a value of Nothing
    ''' leaves its column alone. On failure: 0, the reason in ErrMsg.
    ''' </summary>
    Friend Function Write(Table As String, KeyColumn As String, Key As Integer, ByRef ErrMsg As String, ParamArray ColVals() As Object) As Integer
        Try
            Dim Cols As New List(Of String), Params As New List(Of Object) From {"@Key", Key}
            For i As Integer = 0 To ColVals.Length - 2 Step 2
                If ColVals(i + 1) IsNot Nothing Then Cols.Add(ColVals(i)) : Params.AddRange({"@" & ColVals(i), ColVals(i + 1)})
            Next
            If KeyColumn Is Nothing Then
                Write = ScalarInt("INSERT INTO " & Table & " (" & Join(Cols.ToArray(), ", ") & ") VALUES (@" & Join(Cols.ToArray(), ", @") & "); SELECT SCOPE_IDENTITY();", Params.ToArray())
            ElseIf Cols.Count = 0 Then
                Return 1
            Else
                Write = NonQuery("UPDATE " & Table & " SET " & Join(Cols.Select(Function(c) c & " = @" & c).ToArray(), ", ") & " WHERE " & KeyColumn & " = @Key", Params.ToArray())
            End If
            If Write = 0 Then ErrMsg = "No row of " & Table & " was written."
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Empty text as NULL (Organisation and the like, so a personal role stays one); Nothing stays Nothing.</summary>
    Friend Function OrNull(v As Object) As Object
        Return If(v IsNot Nothing AndAlso Trim(v) = "", DBNull.Value, v)
    End Function

    Public Function UpdatePersonContact(PersonID As Integer, Title As Object, FirstName As Object, MiddleName As Object, LastName As Object,
                                        Suffix As Object, DisplayName As Object, Sex As Object, BirthdayDD As Object, BirthdayMM As Object,
                                        BirthdayYY As Object, Optional EstBirthdayYY As Object = Nothing, Optional LoginID As Object = Nothing,
                                        Optional Remarks As Object = Nothing, Optional OtherName As Object = Nothing,
                                        Optional EntityKey As Object = Nothing, Optional EntityKeyType As Object = Nothing,
                                        Optional ByRef ErrMsg As String = Nothing) As Integer
        Return UpdatePersonEntity(PersonID, EntityKey, Nothing, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex,
                                  BirthdayDD, BirthdayMM, BirthdayYY, Nothing, Nothing, True, ErrMsg)
    End Function

    ''' <summary>Updates a role's contact details, the address as one text.</summary>
    Public Function UpdateRoleContact2(RoleID As Integer, Optional Organisation As Object = Nothing, Optional Designation As Object = Nothing,
                                       Optional Department As Object = Nothing, Optional Address As Object = Nothing,
                                       Optional City As Object = Nothing, Optional State As Object = Nothing,
                                       Optional Country As Object = Nothing, Optional PostalCode As Object = Nothing,
                                       Optional Tel1 As Object = Nothing, Optional Tel2 As Object = Nothing,
                                       Optional Fax As Object = Nothing, Optional Mobile As Object = Nothing,
                                       Optional Email1 As Object = Nothing, Optional Email2 As Object = Nothing,
                                       Optional Website1 As Object = Nothing, Optional Website2 As Object = Nothing,
                                       Optional InfoID As Object = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Return UpdateRoleEntity(RoleID, Nothing, Organisation, Designation, Department, Address, Nothing, Nothing, Nothing, Nothing, Nothing,
                                City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, True, ErrMsg)
    End Function

    ''' <summary>Updates a role's contact details, the address as AddrP1 to AddrP5.</summary>
    Public Function UpdateRoleContact3(RoleID As Integer, Organisation As Object, Designation As Object, Department As Object,
                                       AddrP1 As Object, AddrP2 As Object, AddrP3 As Object, AddrP4 As Object, AddrP5 As Object,
                                       City As Object, State As Object, Country As Object, PostalCode As Object,
                                       Tel1 As Object, Tel2 As Object, Fax As Object, Mobile As Object, Email1 As Object, Email2 As Object,
                                       Optional Website1 As Object = Nothing, Optional Website2 As Object = Nothing,
                                       Optional InfoID As Object = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Return UpdateRoleEntity(RoleID, Nothing, Organisation, Designation, Department, Nothing, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5,
                                City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, True, ErrMsg)
    End Function

    ''' <summary>Updates a role and its person in one call; the pages pass only InfoID (the photo's nugget, 31st place).</summary>
    Public Function UpdatePersonRoleContact2(RoleID As Integer, Optional Title As Object = Nothing, Optional FirstName As Object = Nothing,
                                             Optional MiddleName As Object = Nothing, Optional LastName As Object = Nothing,
                                             Optional Suffix As Object = Nothing, Optional DisplayName As Object = Nothing,
                                             Optional Sex As Object = Nothing, Optional BirthdayDD As Object = Nothing,
                                             Optional BirthdayMM As Object = Nothing, Optional BirthdayYY As Object = Nothing,
                                             Optional OtherName As Object = Nothing, Optional Organisation As Object = Nothing,
                                             Optional Designation As Object = Nothing, Optional Department As Object = Nothing,
                                             Optional AddrP1 As Object = Nothing, Optional AddrP2 As Object = Nothing,
                                             Optional AddrP3 As Object = Nothing, Optional AddrP4 As Object = Nothing,
                                             Optional AddrP5 As Object = Nothing, Optional City As Object = Nothing,
                                             Optional State As Object = Nothing, Optional Country As Object = Nothing,
                                             Optional PostalCode As Object = Nothing, Optional Tel1 As Object = Nothing,
                                             Optional Tel2 As Object = Nothing, Optional Fax As Object = Nothing,
                                             Optional Mobile As Object = Nothing, Optional Email1 As Object = Nothing,
                                             Optional Email2 As Object = Nothing, Optional InfoID As Object = Nothing,
                                             Optional ByRef ErrMsg As String = Nothing) As Integer
        Return Write("tblCtcRoles", "RoleID", RoleID, ErrMsg, "InfoID", InfoID)
    End Function

#End Region

    ''' <summary>Fills AddrP1 to AddrP4 from tblCtcAddrLookup for the country and postal code; no match leaves them as they were.</summary>
    Public Sub GetAddressFromCountryPostalCode(Country As String, PostalCode As String, ByRef AddrP1 As String, ByRef AddrP2 As String,
                                               ByRef AddrP3 As String, ByRef AddrP4 As String, Optional ErrMsg As Object = Nothing)
        Dim A As Dictionary(Of String, String) = ReadRow("SELECT TOP 1 AddrP1, AddrP2, AddrP3, AddrP4 FROM tblCtcAddrLookup WHERE Country = @Country AND PostalCode = @PostalCode",
                                                         "@Country", Country, "@PostalCode", PostalCode)
        If A Is Nothing Then Exit Sub
        AddrP1 = A("AddrP1") : AddrP2 = A("AddrP2") : AddrP3 = A("AddrP3") : AddrP4 = A("AddrP4")
    End Sub

#Region "Relationships"

    ''' <summary>
    ''' Adds the relation RelLookUpID (a tblCtcRelationSetUp row) both ways: RoleID_A to RoleID_B with its RelKeyAB, and
    ''' RoleID_B to RoleID_A with the reverse setup row (ReverseRelLookUpID) and its RelKeyAB (no reverse row: the part of
    ''' RelationshipAB after "/"). Both rows share one LinkID, the first row's RelationshipID, which is returned; 0 with the
    ''' reason in ErrMsg on failure.
    ''' </summary>
    Public Function RelationshipAdd(RoleID_A As Integer, RoleID_B As Integer, RelLookUpID As Object, Optional Remarks As Object = Nothing,
                                    Optional EffectiveDate As Object = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim S As Dictionary(Of String, String) = ReadRow("SELECT S.RelKeyAB, S.RelationshipAB, R.RelLookUpID AS RevID, R.RelKeyAB AS RevKey FROM tblCtcRelationSetUp S " &
                                                             "LEFT JOIN tblCtcRelationSetUp R ON R.RelLookUpID = S.ReverseRelLookUpID WHERE S.RelLookUpID = @ID", "@ID", CInt(RelLookUpID))
            Dim AB As String = S("RelationshipAB")
            Dim LinkID As Integer = ScalarInt("INSERT INTO tblCtcRelationships (RoleID_A, RoleID_B, RelLookUpID, RelKeyAB) VALUES (@A, @B, @ID, @Key); SELECT SCOPE_IDENTITY();",
                                              "@A", RoleID_A, "@B", RoleID_B, "@ID", CInt(RelLookUpID), "@Key", S("RelKeyAB"))
            NonQuery("UPDATE tblCtcRelationships SET LinkID = @LinkID WHERE RelationshipID = @LinkID; " &
                     "INSERT INTO tblCtcRelationships (LinkID, RoleID_A, RoleID_B, RelLookUpID, RelKeyAB) VALUES (@LinkID, @B, @A, @ID, @Key)",
                     "@LinkID", LinkID, "@A", RoleID_A, "@B", RoleID_B, "@ID", If(S("RevID") = "", Nothing, S("RevID")),
                     "@Key", If(S("RevKey") = "", AB.Substring(AB.IndexOf("/"c) + 1), S("RevKey")))
            Return LinkID
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Removes both rows of the relation LinkID; returns the number of rows removed (0 and ErrMsg when none).</summary>
    Public Function RelationshipRemove(LinkID As Object, Optional ByRef ErrMsg As String = Nothing) As Integer
        RelationshipRemove = NonQuery("DELETE FROM tblCtcRelationships WHERE LinkID = @LinkID", "@LinkID", CInt(LinkID))
        If RelationshipRemove = 0 Then ErrMsg = "Relationship " & LinkID & " not found."
    End Function

#End Region

#Region "Mail"

    ''' <summary>The default sender from web.config's appSettings DefaultFromAddress and DefaultFromName.</summary>
    Public Function GetDefaultEmailSettings() As EmailSettings
        Return New EmailSettings With {.DefaultFromAddress = ConfigurationManager.AppSettings("DefaultFromAddress"),
                                       .DefaultFromName = ConfigurationManager.AppSettings("DefaultFromName")}
    End Function

    ''' <summary>
    ''' Sends a mail with System.Net.Mail into web.config's smtp pickup directory (a "~/" path). Sender is "address|name";
    ''' To, Cc and Bcc are comma-separated. Returns True; on failure puts the reason into Status and returns False.
    ''' </summary>
    Public Function SendEmail5(Subject As String, Body As String, Sender As String, ToList As String, CcList As String, BccList As String,
                               SenderRoleID As Integer, ByRef Status As String) As Boolean
        Try
            Dim From() As String = Sender.Split("|"c)
            Using msg As New MailMessage() With {.From = New MailAddress(From(0), From(1)), .Subject = Subject, .Body = Body}
                msg.To.Add(ToList)
                If CcList <> "" Then msg.CC.Add(CcList)
                If BccList <> "" Then msg.Bcc.Add(BccList)
                Dim cfg As SmtpSection = ConfigurationManager.GetSection("system.net/mailSettings/smtp")
                Dim dir As String = ResolvePath(cfg.SpecifiedPickupDirectory.PickupDirectoryLocation)
                IO.Directory.CreateDirectory(dir)
                Using client As New SmtpClient() With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = dir}
                    client.Send(msg)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Status = ex.Message
            Return False
        End Try
    End Function

#End Region

End Module

''' <summary>The default sender (GetDefaultEmailSettings).</summary>
Public Class EmailSettings
    Public DefaultFromAddress, DefaultFromName As String
End Class
