' Stand-in for the host application's iContact library: iContact2, creating and updating person and role entities
' (JSON.ashx's UpdateProfile; iContact's updates go through here too). An argument passed as Nothing leaves its
' column alone; the updates return > 0 on success, else 0 with the reason in ErrMsg.

Public Module iContact2

    ''' <summary>Adds a person (tblCtcPersons) and returns its PersonID; 0 with the reason in ErrMsg on failure.</summary>
    Public Function CreatePersonEntity(EntityKey As String, Title As String, FirstName As String, MiddleName As String, LastName As String,
                                       OtherName As String, Suffix As String, DisplayName As String, Sex As String, BirthdayDD As Object,
                                       BirthdayMM As Object, BirthdayYY As Object, Remarks As String, LoginID As Integer,
                                       AllowDuplicateKey As Boolean, EntityKeyType As String, ByRef ErrMsg As String) As Integer
        Dim PersonID As Integer = Write("tblCtcPersons", Nothing, 0, ErrMsg, "EntityType", "I")
        If PersonID > 0 AndAlso UpdatePersonEntity(PersonID, EntityKey, EntityKeyType, Title, FirstName, MiddleName, LastName, Suffix, DisplayName,
                                                   OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, Nothing, True, ErrMsg) > 0 Then Return PersonID
        Return 0
    End Function

    ''' <summary>Adds a role (tblCtcRoles) for a person and returns its RoleID; 0 with the reason in ErrMsg on failure.</summary>
    Public Function CreateRoleEntity(PersonID As Integer, Organisation As String, Designation As String, Department As String,
                                     Address As String, City As String, State As String, Country As String, PostalCode As String,
                                     Tel1 As String, Tel2 As String, Fax As String, Mobile As String, Email1 As String, Email2 As String,
                                     Website1 As String, Website2 As String, InfoID As Integer, AddrP1 As String, AddrP2 As String,
                                     AddrP3 As String, AddrP4 As String, AddrP5 As String, Remarks As String, CreatedBy As Integer,
                                     AllowSecondPersonalRole As Boolean, ByRef ErrMsg As String) As Integer
        Dim RoleID As Integer = Write("tblCtcRoles", Nothing, 0, ErrMsg, "PersonID", PersonID)
        If RoleID > 0 AndAlso UpdateRoleEntity(RoleID, Nothing, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5,
                                               City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2,
                                               Nothing, True, ErrMsg) > 0 Then Return RoleID
        Return 0
    End Function

    ''' <summary>Updates a person (an empty EntityKey is stored as NULL).</summary>
    Public Function UpdatePersonEntity(PersonID As Integer, EntityKey As Object, EntityKeyType As Object, Title As Object, FirstName As Object,
                                       MiddleName As Object, LastName As Object, Suffix As Object, DisplayName As Object, OtherName As Object,
                                       Sex As Object, BirthdayDD As Object, BirthdayMM As Object, BirthdayYY As Object, Remarks As Object,
                                       LoginID As Object, StampModified As Boolean, ByRef ErrMsg As String) As Integer
        Return Write("tblCtcPersons", "PersonID", PersonID, ErrMsg, "EntityKey", OrNull(EntityKey), "EntityKeyType", EntityKeyType,
                     "Title", Title, "FirstName", FirstName, "MiddleName", MiddleName, "LastName", LastName, "Suffix", Suffix,
                     "DisplayName", DisplayName, "OtherName", OtherName, "Sex", Sex, "BirthdayDD", BirthdayDD, "BirthdayMM", BirthdayMM,
                     "BirthdayYY", BirthdayYY, "PersonRemarks", Remarks, "LoginID", LoginID)
    End Function

    ''' <summary>Updates a role (an empty Organisation, Designation or Department is stored as NULL).</summary>
    Public Function UpdateRoleEntity(RoleID As Integer, PersonID As Object, Organisation As Object, Designation As Object, Department As Object,
                                     Address As Object, AddrP1 As Object, AddrP2 As Object, AddrP3 As Object, AddrP4 As Object, AddrP5 As Object,
                                     City As Object, State As Object, Country As Object, PostalCode As Object, Tel1 As Object, Tel2 As Object,
                                     Fax As Object, Mobile As Object, Email1 As Object, Email2 As Object, Website1 As Object, Website2 As Object,
                                     InfoID As Object, StampModified As Boolean, ByRef ErrMsg As String) As Integer
        Return Write("tblCtcRoles", "RoleID", RoleID, ErrMsg, "Organisation", OrNull(Organisation), "Designation", OrNull(Designation),
                     "Department", OrNull(Department), "Address", Address, "AddrP1", AddrP1, "AddrP2", AddrP2, "AddrP3", AddrP3,
                     "AddrP4", AddrP4, "AddrP5", AddrP5, "City", City, "State", State, "Country", Country, "PostalCode", PostalCode,
                     "Tel1", Tel1, "Tel2", Tel2, "Fax", Fax, "Mobile", Mobile, "Email1", Email1, "Email2", Email2,
                     "Website1", Website1, "Website2", Website2, "InfoID", InfoID)
    End Function

End Module
