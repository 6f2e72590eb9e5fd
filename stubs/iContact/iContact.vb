' Stand-in for the host application's iContact library (its contacts: persons, roles, relations, addresses, mail).
' Works on the stand-in database with parameterised SQL. Persons are rows of tblCtcPersons; a person's roles are rows
' of tblCtcRoles, the personal role being the one without an Organisation. Update calls leave a column alone when its
' argument is Nothing, return > 0 on success and otherwise put the reason into their last argument.
Imports System.Configuration
Imports System.IO
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Web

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
    Public Function HavePersonPermission(PersonID As Integer, Optional Perm As Permission = Permission.Read) As Boolean
        Dim LoginID As Integer = IGWebAppSecure.Main.GetCurrentLoginID()
        If LoginID <= 0 OrElse PersonID <= 0 Then Return False
        Return ToInt(Scalar("SELECT dbo.fnCtc_IsSelfOrSecurityAdmin(@LoginID, @PersonID)", "@LoginID", LoginID, "@PersonID", PersonID)) > 0
    End Function

    ''' <summary>The signed-in person's PersonID (0 when not signed in or the login has no person).</summary>
    Public Function GetCurrentPersonID() As Integer
        Return IGWebAppSecure.Main.GetCurrentEntityID()
    End Function

    ''' <summary>The signed-in person's personal role (the one with no Organisation); 0 when none.</summary>
    Public Function GetCurrentRoleID(Optional PickerType As iContactPickerTextBox.PickerType = iContactPickerTextBox.PickerType.Contact) As Integer
        Dim PersonID As Integer = GetCurrentPersonID()
        If PersonID <= 0 Then Return 0
        Return GetPersonalRoleID(PersonID)
    End Function

    ''' <summary>The PersonID a role belongs to; 0 when the role does not exist.</summary>
    Public Function GetPersonID(RoleID As Integer) As Integer
        Return ToInt(Scalar("SELECT PersonID FROM tblCtcRoles WHERE RoleID = @RoleID", "@RoleID", RoleID))
    End Function

    ''' <summary>The person's personal role (lowest RoleID without Organisation); 0 (and ErrMsg) when none.</summary>
    Public Function GetPersonalRoleID(PersonID As Integer, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim RoleID As Integer = ToInt(Scalar("SELECT TOP 1 RoleID FROM tblCtcRoles WHERE PersonID = @PersonID AND LEN(ISNULL(Organisation, '')) = 0 ORDER BY RoleID", "@PersonID", PersonID))
            If RoleID <= 0 Then ErrMsg = "No personal role found for person " & PersonID & "."
            Return RoleID
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>The InfoID (knowledge-base nugget holding the photo) of the person's personal role; 0 when none.</summary>
    Public Function GetPersonInfoID(PersonID As Integer, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Return ToInt(Scalar("SELECT TOP 1 InfoID FROM tblCtcRoles WHERE PersonID = @PersonID AND LEN(ISNULL(Organisation, '')) = 0 ORDER BY RoleID", "@PersonID", PersonID))
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

#End Region

#Region "Reading persons and roles"

    ''' <summary>
    ''' Reads a person into the ByRef arguments (a column that is NULL gives ""). Returns 1, or 0 with ErrMsg when the
    ''' person does not exist (the arguments are then left as they were).
    ''' </summary>
    Public Function GetPersonDetails2(PersonID As Integer,
                                      Optional ByRef Title As String = Nothing, Optional ByRef FirstName As String = Nothing,
                                      Optional ByRef MiddleName As String = Nothing, Optional ByRef LastName As String = Nothing,
                                      Optional ByRef Suffix As String = Nothing, Optional ByRef DisplayName As String = Nothing,
                                      Optional ByRef Sex As String = Nothing, Optional ByRef BirthdayDD As String = Nothing,
                                      Optional ByRef BirthdayMM As String = Nothing, Optional ByRef BirthdayYY As String = Nothing,
                                      Optional ByRef EstBirthdayYY As String = Nothing, Optional ByRef LoginID As String = Nothing,
                                      Optional ByRef Remarks As String = Nothing, Optional ByRef EntityType As String = Nothing,
                                      Optional ByRef CreatedDate As String = Nothing, Optional ByRef ModifiedDate As String = Nothing,
                                      Optional ByRef OtherName As String = Nothing, Optional ByRef EntityKey As String = Nothing,
                                      Optional ByRef EntityKeyType As String = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim P As Dictionary(Of String, Object) = ReadRow("SELECT * FROM tblCtcPersons WHERE PersonID = @PersonID", "@PersonID", PersonID)
            If P Is Nothing Then
                ErrMsg = "Person " & PersonID & " not found."
                Return 0
            End If
            ReadPerson(P, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID)
            ReadInto(P, "EstBirthdayYY", EstBirthdayYY)
            ReadInto(P, "Remarks", Remarks)
            ReadInto(P, "PersonRemarks", Remarks)
            ReadInto(P, "EntityType", EntityType)
            ReadInto(P, "CreatedDate", CreatedDate)
            ReadInto(P, "ModifiedDate", ModifiedDate)
            ReadInto(P, "OtherName", OtherName)
            ReadInto(P, "EntityKey", EntityKey)
            ReadInto(P, "EntityKeyType", EntityKeyType)
            Return 1
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    Private Sub ReadPerson(P As Dictionary(Of String, Object), ByRef Title As String, ByRef FirstName As String, ByRef MiddleName As String,
                           ByRef LastName As String, ByRef Suffix As String, ByRef DisplayName As String, ByRef Sex As String,
                           ByRef BirthdayDD As String, ByRef BirthdayMM As String, ByRef BirthdayYY As String, ByRef LoginID As String)
        ReadInto(P, "Title", Title)
        ReadInto(P, "FirstName", FirstName)
        ReadInto(P, "MiddleName", MiddleName)
        ReadInto(P, "LastName", LastName)
        ReadInto(P, "Suffix", Suffix)
        ReadInto(P, "DisplayName", DisplayName)
        ReadInto(P, "Sex", Sex)
        ReadInto(P, "BirthdayDD", BirthdayDD)
        ReadInto(P, "BirthdayMM", BirthdayMM)
        ReadInto(P, "BirthdayYY", BirthdayYY)
        ReadInto(P, "LoginID", LoginID)
    End Sub

    ' Reads a role and its person; Nothing (and ErrMsg) when the role does not exist.
    Private Function ReadRole(RoleID As Integer, ByRef ErrMsg As String, ByRef P As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim R As Dictionary(Of String, Object) = ReadRow("SELECT * FROM tblCtcRoles WHERE RoleID = @RoleID", "@RoleID", RoleID)
        If R Is Nothing Then
            ErrMsg = "Role " & RoleID & " not found."
            Return Nothing
        End If
        P = ReadRow("SELECT * FROM tblCtcPersons WHERE PersonID = @PersonID", "@PersonID", ToInt(R("PersonID")))
        Return R
    End Function

    ''' <summary>
    ''' Reads a role (with its person's particulars and LoginID) into the ByRef arguments, the address as AddrP1 to AddrP5
    ''' (and the one-text Address at 34th place). Returns 1, or 0 with ErrMsg when the role does not exist.
    ''' </summary>
    Public Function GetRoleDetails2(RoleID As Integer,
                                    Optional ByRef PersonID As String = Nothing, Optional ByRef Title As String = Nothing,
                                    Optional ByRef FirstName As String = Nothing, Optional ByRef MiddleName As String = Nothing,
                                    Optional ByRef LastName As String = Nothing, Optional ByRef Suffix As String = Nothing,
                                    Optional ByRef DisplayName As String = Nothing, Optional ByRef Sex As String = Nothing,
                                    Optional ByRef BirthdayDD As String = Nothing, Optional ByRef BirthdayMM As String = Nothing,
                                    Optional ByRef BirthdayYY As String = Nothing, Optional ByRef LoginID As String = Nothing,
                                    Optional ByRef Organisation As String = Nothing, Optional ByRef Designation As String = Nothing,
                                    Optional ByRef Department As String = Nothing,
                                    Optional ByRef AddrP1 As String = Nothing, Optional ByRef AddrP2 As String = Nothing,
                                    Optional ByRef AddrP3 As String = Nothing, Optional ByRef AddrP4 As String = Nothing,
                                    Optional ByRef AddrP5 As String = Nothing,
                                    Optional ByRef City As String = Nothing, Optional ByRef State As String = Nothing,
                                    Optional ByRef Country As String = Nothing, Optional ByRef PostalCode As String = Nothing,
                                    Optional ByRef Tel1 As String = Nothing, Optional ByRef Tel2 As String = Nothing,
                                    Optional ByRef Fax As String = Nothing, Optional ByRef Mobile As String = Nothing,
                                    Optional ByRef Email1 As String = Nothing, Optional ByRef Email2 As String = Nothing,
                                    Optional ByRef Website1 As String = Nothing, Optional ByRef Website2 As String = Nothing,
                                    Optional ByRef Address As String = Nothing, Optional ByRef InfoID As String = Nothing,
                                    Optional ByRef EntityKey As String = Nothing, Optional ByRef OtherName As String = Nothing,
                                    Optional ByRef Remarks As String = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim P As Dictionary(Of String, Object) = Nothing
            Dim R As Dictionary(Of String, Object) = ReadRole(RoleID, ErrMsg, P)
            If R Is Nothing Then Return 0
            ReadInto(R, "PersonID", PersonID)
            ReadPerson(P, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID)
            ReadInto(P, "EntityKey", EntityKey)
            ReadInto(P, "OtherName", OtherName)
            ReadRoleContact(R, Organisation, Designation, Department, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2)
            ReadInto(R, "AddrP1", AddrP1)
            ReadInto(R, "AddrP2", AddrP2)
            ReadInto(R, "AddrP3", AddrP3)
            ReadInto(R, "AddrP4", AddrP4)
            ReadInto(R, "AddrP5", AddrP5)
            ReadInto(R, "Address", Address)
            ReadInto(R, "InfoID", InfoID)
            ReadInto(R, "Remarks", Remarks)
            Return 1
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' As GetRoleDetails2, with the address as one text (17th place) instead of AddrP1 to AddrP5 (made of the
    ''' non-empty parts, one line each, when the role has no one-text address).
    ''' </summary>
    Public Function GetRoleDetails(RoleID As Integer,
                                   Optional ByRef PersonID As String = Nothing, Optional ByRef Title As String = Nothing,
                                   Optional ByRef FirstName As String = Nothing, Optional ByRef MiddleName As String = Nothing,
                                   Optional ByRef LastName As String = Nothing, Optional ByRef Suffix As String = Nothing,
                                   Optional ByRef DisplayName As String = Nothing, Optional ByRef Sex As String = Nothing,
                                   Optional ByRef BirthdayDD As String = Nothing, Optional ByRef BirthdayMM As String = Nothing,
                                   Optional ByRef BirthdayYY As String = Nothing, Optional ByRef LoginID As String = Nothing,
                                   Optional ByRef Organisation As String = Nothing, Optional ByRef Designation As String = Nothing,
                                   Optional ByRef Department As String = Nothing, Optional ByRef Address As String = Nothing,
                                   Optional ByRef City As String = Nothing, Optional ByRef State As String = Nothing,
                                   Optional ByRef Country As String = Nothing, Optional ByRef PostalCode As String = Nothing,
                                   Optional ByRef Tel1 As String = Nothing, Optional ByRef Tel2 As String = Nothing,
                                   Optional ByRef Fax As String = Nothing, Optional ByRef Mobile As String = Nothing,
                                   Optional ByRef Email1 As String = Nothing, Optional ByRef Email2 As String = Nothing,
                                   Optional ByRef Website1 As String = Nothing, Optional ByRef Website2 As String = Nothing,
                                   Optional ByRef InfoID As String = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim P As Dictionary(Of String, Object) = Nothing
            Dim R As Dictionary(Of String, Object) = ReadRole(RoleID, ErrMsg, P)
            If R Is Nothing Then Return 0
            ReadInto(R, "PersonID", PersonID)
            ReadPerson(P, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID)
            ReadRoleContact(R, Organisation, Designation, Department, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2)
            ReadInto(R, "Address", Address)
            If Len(Trim(Address)) = 0 Then
                ' No one-text address stored: the parts AddrP1 to AddrP5, one line each.
                Dim Lines As New List(Of String)
                For Each c As String In {"AddrP1", "AddrP2", "AddrP3", "AddrP4", "AddrP5"}
                    Dim part As String = ""
                    ReadInto(R, c, part)
                    If Len(Trim(part)) > 0 Then Lines.Add(Trim(part))
                Next
                Address = String.Join(vbCrLf, Lines)
            End If
            ReadInto(R, "InfoID", InfoID)
            Return 1
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    Private Sub ReadRoleContact(R As Dictionary(Of String, Object), ByRef Organisation As String, ByRef Designation As String, ByRef Department As String,
                                ByRef City As String, ByRef State As String, ByRef Country As String, ByRef PostalCode As String,
                                ByRef Tel1 As String, ByRef Tel2 As String, ByRef Fax As String, ByRef Mobile As String,
                                ByRef Email1 As String, ByRef Email2 As String, ByRef Website1 As String, ByRef Website2 As String)
        ReadInto(R, "Organisation", Organisation)
        ReadInto(R, "Designation", Designation)
        ReadInto(R, "Department", Department)
        ReadInto(R, "City", City)
        ReadInto(R, "State", State)
        ReadInto(R, "Country", Country)
        ReadInto(R, "PostalCode", PostalCode)
        ReadInto(R, "Tel1", Tel1)
        ReadInto(R, "Tel2", Tel2)
        ReadInto(R, "Fax", Fax)
        ReadInto(R, "Mobile", Mobile)
        ReadInto(R, "Email1", Email1)
        ReadInto(R, "Email2", Email2)
        ReadInto(R, "Website1", Website1)
        ReadInto(R, "Website2", Website2)
    End Sub

#End Region

#Region "Updating persons and roles"

    ' The person columns shared by the person updates (Nothing leaves a column alone).
    Friend Sub AddPersonColumns(C As ColumnValues, Title As Object, FirstName As Object, MiddleName As Object, LastName As Object,
                                Suffix As Object, DisplayName As Object, OtherName As Object, Sex As Object,
                                BirthdayDD As Object, BirthdayMM As Object, BirthdayYY As Object)
        C.Text("Title", Title)
        C.Text("FirstName", FirstName)
        C.Text("MiddleName", MiddleName)
        C.Text("LastName", LastName)
        C.Text("Suffix", Suffix)
        C.Text("DisplayName", DisplayName)
        C.Text("OtherName", OtherName)
        C.Text("Sex", Sex)
        C.Text("BirthdayDD", TrimText(BirthdayDD))
        C.Text("BirthdayMM", TrimText(BirthdayMM))
        C.Text("BirthdayYY", TrimText(BirthdayYY))
    End Sub

    ' The role columns shared by the role updates (Nothing leaves a column alone; an empty Organisation,
    ' Designation or Department is stored as NULL, so a personal role stays one).
    Friend Sub AddRoleColumns(C As ColumnValues, Organisation As Object, Designation As Object, Department As Object,
                              City As Object, State As Object, Country As Object, PostalCode As Object,
                              Tel1 As Object, Tel2 As Object, Fax As Object, Mobile As Object, Email1 As Object, Email2 As Object,
                              Website1 As Object, Website2 As Object, InfoID As Object)
        C.TextOrNull("Organisation", Organisation)
        C.TextOrNull("Designation", Designation)
        C.TextOrNull("Department", Department)
        C.Text("City", City)
        C.Text("State", State)
        C.Text("Country", Country)
        C.Text("PostalCode", PostalCode)
        C.Text("Tel1", Tel1)
        C.Text("Tel2", Tel2)
        C.Text("Fax", Fax)
        C.Text("Mobile", Mobile)
        C.Text("Email1", Email1)
        C.Text("Email2", Email2)
        C.Text("Website1", Website1)
        C.Text("Website2", Website2)
        C.Number("InfoID", InfoID)
    End Sub

    ' Nothing stays Nothing, anything else becomes its trimmed text.
    Friend Function TrimText(v As Object) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        Return Trim(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture))
    End Function

    Friend Sub AddAddrParts(C As ColumnValues, AddrP1 As Object, AddrP2 As Object, AddrP3 As Object, AddrP4 As Object, AddrP5 As Object)
        C.Text("AddrP1", AddrP1)
        C.Text("AddrP2", AddrP2)
        C.Text("AddrP3", AddrP3)
        C.Text("AddrP4", AddrP4)
        C.Text("AddrP5", AddrP5)
    End Sub

    ' True when another person than ExceptPersonID already has this EntityKey (an empty key never clashes).
    Friend Function EntityKeyTaken(EntityKey As Object, ExceptPersonID As Integer) As Boolean
        If EntityKey Is Nothing Then Return False
        Dim k As String = Trim(CStr(EntityKey))
        If k.Length = 0 Then Return False
        Return ToInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE EntityKey = @EntityKey AND PersonID <> @PersonID",
                            "@EntityKey", k, "@PersonID", ExceptPersonID)) > 0
    End Function

    ' Writes the person's columns; returns 1 on success, else 0 with ErrMsg.
    Friend Function WritePerson(PersonID As Integer, C As ColumnValues, EntityKey As Object, ByRef ErrMsg As String, Optional StampModified As Boolean = True) As Integer
        If ToInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE PersonID = @PersonID", "@PersonID", PersonID)) = 0 Then
            ErrMsg = "Person " & PersonID & " not found."
            Return 0
        End If
        If EntityKeyTaken(EntityKey, PersonID) Then
            ErrMsg = "The ID " & Trim(CStr(EntityKey)) & " belongs to another person."
            Return 0
        End If
        If C.Count > 0 Then
            If StampModified Then C.Stamp(False)
            C.Update("PersonID", PersonID)
        End If
        Return 1
    End Function

    ' Writes the role's columns; returns 1 on success, else 0 with ErrMsg.
    Friend Function WriteRole(RoleID As Integer, C As ColumnValues, ByRef ErrMsg As String, Optional StampModified As Boolean = True) As Integer
        If ToInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE RoleID = @RoleID", "@RoleID", RoleID)) = 0 Then
            ErrMsg = "Role " & RoleID & " not found."
            Return 0
        End If
        If C.Count > 0 Then
            If StampModified Then C.Stamp(False)
            C.Update("RoleID", RoleID)
        End If
        Return 1
    End Function

    ''' <summary>Updates a person's particulars; > 0 on success, else 0 with the reason in ErrMsg.</summary>
    Public Function UpdatePersonContact(PersonID As Integer,
                                        Optional Title As Object = Nothing, Optional FirstName As Object = Nothing,
                                        Optional MiddleName As Object = Nothing, Optional LastName As Object = Nothing,
                                        Optional Suffix As Object = Nothing, Optional DisplayName As Object = Nothing,
                                        Optional Sex As Object = Nothing, Optional BirthdayDD As Object = Nothing,
                                        Optional BirthdayMM As Object = Nothing, Optional BirthdayYY As Object = Nothing,
                                        Optional EstBirthdayYY As Object = Nothing, Optional LoginID As Object = Nothing,
                                        Optional Remarks As Object = Nothing, Optional OtherName As Object = Nothing,
                                        Optional EntityKey As Object = Nothing, Optional EntityKeyType As Object = Nothing,
                                        Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim C As New ColumnValues("tblCtcPersons")
            AddPersonColumns(C, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY)
            C.Text("EstBirthdayYY", TrimText(EstBirthdayYY))
            C.Number("LoginID", LoginID)
            C.Text("Remarks", Remarks)
            C.Text("PersonRemarks", Remarks)
            C.TextOrNull("EntityKey", EntityKey)
            C.Text("EntityKeyType", EntityKeyType)
            Return WritePerson(PersonID, C, EntityKey, ErrMsg)
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Updates a role's contact details, the address as one text; > 0 on success, else 0 with ErrMsg.</summary>
    Public Function UpdateRoleContact2(RoleID As Integer,
                                       Optional Organisation As Object = Nothing, Optional Designation As Object = Nothing,
                                       Optional Department As Object = Nothing, Optional Address As Object = Nothing,
                                       Optional City As Object = Nothing, Optional State As Object = Nothing,
                                       Optional Country As Object = Nothing, Optional PostalCode As Object = Nothing,
                                       Optional Tel1 As Object = Nothing, Optional Tel2 As Object = Nothing,
                                       Optional Fax As Object = Nothing, Optional Mobile As Object = Nothing,
                                       Optional Email1 As Object = Nothing, Optional Email2 As Object = Nothing,
                                       Optional Website1 As Object = Nothing, Optional Website2 As Object = Nothing,
                                       Optional InfoID As Object = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim C As New ColumnValues("tblCtcRoles")
            AddRoleColumns(C, Organisation, Designation, Department, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID)
            C.Text("Address", Address)
            Return WriteRole(RoleID, C, ErrMsg)
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Updates a role's contact details, the address as AddrP1 to AddrP5; > 0 on success, else 0 with ErrMsg.</summary>
    Public Function UpdateRoleContact3(RoleID As Integer,
                                       Optional Organisation As Object = Nothing, Optional Designation As Object = Nothing,
                                       Optional Department As Object = Nothing,
                                       Optional AddrP1 As Object = Nothing, Optional AddrP2 As Object = Nothing,
                                       Optional AddrP3 As Object = Nothing, Optional AddrP4 As Object = Nothing,
                                       Optional AddrP5 As Object = Nothing,
                                       Optional City As Object = Nothing, Optional State As Object = Nothing,
                                       Optional Country As Object = Nothing, Optional PostalCode As Object = Nothing,
                                       Optional Tel1 As Object = Nothing, Optional Tel2 As Object = Nothing,
                                       Optional Fax As Object = Nothing, Optional Mobile As Object = Nothing,
                                       Optional Email1 As Object = Nothing, Optional Email2 As Object = Nothing,
                                       Optional Website1 As Object = Nothing, Optional Website2 As Object = Nothing,
                                       Optional InfoID As Object = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim C As New ColumnValues("tblCtcRoles")
            AddRoleColumns(C, Organisation, Designation, Department, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID)
            AddAddrParts(C, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5)
            Return WriteRole(RoleID, C, ErrMsg)
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Updates a role and its person in one call (the pages pass only InfoID, the photo's nugget, at 31st place);
    ''' > 0 on success, else 0 with ErrMsg.
    ''' </summary>
    Public Function UpdatePersonRoleContact2(RoleID As Integer,
                                             Optional Title As Object = Nothing, Optional FirstName As Object = Nothing,
                                             Optional MiddleName As Object = Nothing, Optional LastName As Object = Nothing,
                                             Optional Suffix As Object = Nothing, Optional DisplayName As Object = Nothing,
                                             Optional Sex As Object = Nothing, Optional BirthdayDD As Object = Nothing,
                                             Optional BirthdayMM As Object = Nothing, Optional BirthdayYY As Object = Nothing,
                                             Optional OtherName As Object = Nothing,
                                             Optional Organisation As Object = Nothing, Optional Designation As Object = Nothing,
                                             Optional Department As Object = Nothing,
                                             Optional AddrP1 As Object = Nothing, Optional AddrP2 As Object = Nothing,
                                             Optional AddrP3 As Object = Nothing, Optional AddrP4 As Object = Nothing,
                                             Optional AddrP5 As Object = Nothing,
                                             Optional City As Object = Nothing, Optional State As Object = Nothing,
                                             Optional Country As Object = Nothing, Optional PostalCode As Object = Nothing,
                                             Optional Tel1 As Object = Nothing, Optional Tel2 As Object = Nothing,
                                             Optional Fax As Object = Nothing, Optional Mobile As Object = Nothing,
                                             Optional Email1 As Object = Nothing, Optional Email2 As Object = Nothing,
                                             Optional InfoID As Object = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim R As New ColumnValues("tblCtcRoles")
            AddRoleColumns(R, Organisation, Designation, Department, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Nothing, Nothing, InfoID)
            AddAddrParts(R, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5)
            If WriteRole(RoleID, R, ErrMsg) <= 0 Then Return 0
            Dim P As New ColumnValues("tblCtcPersons")
            AddPersonColumns(P, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY)
            If P.Count > 0 Then
                If WritePerson(GetPersonID(RoleID), P, Nothing, ErrMsg) <= 0 Then Return 0
            End If
            Return 1
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

#End Region

#Region "Address look-up"

    ''' <summary>
    ''' Fills AddrP1 to AddrP4 from tblCtcAddrLookup for the country (any country when empty) and postal code; returns True.
    ''' No match leaves them as they were, returns False and puts the reason into ErrMsg.
    ''' </summary>
    Public Function GetAddressFromCountryPostalCode(Country As String, PostalCode As String,
                                                    ByRef AddrP1 As String, ByRef AddrP2 As String,
                                                    ByRef AddrP3 As String, ByRef AddrP4 As String,
                                                    Optional ByRef ErrMsg As String = Nothing) As Boolean
        Try
            Dim code As String = Trim(If(PostalCode, ""))
            Dim ctry As String = Trim(If(Country, ""))
            If code.Length = 0 Then
                ErrMsg = "No postal code given."
                Return False
            End If
            Dim A As Dictionary(Of String, Object)
            If ctry.Length = 0 Then
                A = ReadRow("SELECT TOP 1 AddrP1, AddrP2, AddrP3, AddrP4 FROM tblCtcAddrLookup WHERE PostalCode = @PostalCode", "@PostalCode", code)
            Else
                A = ReadRow("SELECT TOP 1 AddrP1, AddrP2, AddrP3, AddrP4 FROM tblCtcAddrLookup WHERE Country = @Country AND PostalCode = @PostalCode",
                            "@Country", ctry, "@PostalCode", code)
            End If
            If A Is Nothing Then
                ErrMsg = "No address found for postal code " & code & "."
                Return False
            End If
            ReadInto(A, "AddrP1", AddrP1)
            ' The unit number is rarely in the look-up: one typed in is kept unless the look-up has one.
            Dim Unit As String = ""
            ReadInto(A, "AddrP2", Unit)
            If Unit.Length > 0 Then AddrP2 = Unit
            ReadInto(A, "AddrP3", AddrP3)
            ReadInto(A, "AddrP4", AddrP4)
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Relationships"

    ''' <summary>
    ''' Adds the relation RelLookUpID (tblCtcRelationSetUp, e.g. 'Father/Son') between two roles both ways: a row
    ''' RoleID_A to RoleID_B with the setup's RelKeyAB, and a row RoleID_B to RoleID_A with the reverse setup row
    ''' (ReverseRelLookUpID) and its RelKeyAB. Both rows share one LinkID, the RelationshipID of the first row, which
    ''' is returned; 0 with the reason in ErrMsg on failure (as the pages do, a pair with two rows already counts as
    ''' related). Remarks and EffectiveDate are accepted and kept only where tblCtcRelationships has such columns.
    ''' </summary>
    Public Function RelationshipAdd(RoleID_A As Integer, RoleID_B As Integer, RelLookUpID As Object,
                                    Optional Remarks As Object = Nothing, Optional EffectiveDate As Object = Nothing,
                                    Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            If RoleID_A <= 0 OrElse RoleID_B <= 0 Then
                ErrMsg = "Person Required"
                Return 0
            End If
            If RoleID_A = RoleID_B Then
                ErrMsg = "You cannot create relationship to your self"
                Return 0
            End If
            If ToInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE RoleID = @A OR RoleID = @B", "@A", RoleID_A, "@B", RoleID_B)) < 2 Then
                ErrMsg = "Role not found."
                Return 0
            End If
            Dim S As Dictionary(Of String, Object) = ReadRow("SELECT RelLookUpID, RelationshipAB, RelKeyAB, ReverseRelLookUpID FROM tblCtcRelationSetUp WHERE RelLookUpID = @ID",
                                                             "@ID", ToInt(RelLookUpID))
            If S Is Nothing Then
                ErrMsg = "Relation Required"
                Return 0
            End If
            If ToInt(Scalar("SELECT COUNT(*) FROM tblCtcRelationships WHERE (RoleID_A = @A AND RoleID_B = @B) OR (RoleID_A = @B AND RoleID_B = @A)",
                            "@A", RoleID_A, "@B", RoleID_B)) > 1 Then
                ErrMsg = "Relationship Exist"
                Return 0
            End If
            Dim KeyAB As String = ""
            ReadInto(S, "RelKeyAB", KeyAB)
            ' The other direction: the setup row named by ReverseRelLookUpID, else the one reading "B/A".
            Dim RevID As Integer = ToInt(S("ReverseRelLookUpID"))
            Dim Rev As Dictionary(Of String, Object) = Nothing
            If RevID > 0 Then Rev = ReadRow("SELECT RelLookUpID, RelKeyAB FROM tblCtcRelationSetUp WHERE RelLookUpID = @ID", "@ID", RevID)
            Dim AB As String = ""
            ReadInto(S, "RelationshipAB", AB)
            Dim pos As Integer = AB.IndexOf("/"c)
            If Rev Is Nothing AndAlso pos >= 0 Then
                Rev = ReadRow("SELECT TOP 1 RelLookUpID, RelKeyAB FROM tblCtcRelationSetUp WHERE RelationshipAB = @BA ORDER BY RelLookUpID",
                              "@BA", AB.Substring(pos + 1) & "/" & AB.Substring(0, pos))
            End If
            Dim KeyBA As String = If(pos >= 0, AB.Substring(pos + 1), KeyAB)
            Dim RevLookUpID As Object = Nothing
            If Rev IsNot Nothing Then
                ReadInto(Rev, "RelKeyAB", KeyBA)
                RevLookUpID = ToInt(Rev("RelLookUpID"))
            End If

            Dim LinkID As Integer = InsertRelation(Nothing, RoleID_A, RoleID_B, ToInt(S("RelLookUpID")), KeyAB, Remarks, EffectiveDate)
            If LinkID <= 0 Then
                ErrMsg = "The relationship could not be added."
                Return 0
            End If
            NonQuery("UPDATE tblCtcRelationships SET LinkID = @LinkID WHERE RelationshipID = @LinkID", "@LinkID", LinkID)
            InsertRelation(LinkID, RoleID_B, RoleID_A, RevLookUpID, KeyBA, Remarks, EffectiveDate)
            Return LinkID
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    Private Function InsertRelation(LinkID As Object, A As Integer, B As Integer, RelLookUpID As Object, Key As String, Remarks As Object, EffectiveDate As Object) As Integer
        Dim C As New ColumnValues("tblCtcRelationships")
        C.SetValue("LinkID", LinkID)
        C.SetValue("RoleID_A", A)
        C.SetValue("RoleID_B", B)
        C.SetValue("RelLookUpID", RelLookUpID)
        C.SetValue("RelKeyAB", Key)
        C.Text("Remarks", Remarks)
        If EffectiveDate IsNot Nothing AndAlso IsDate(EffectiveDate) Then C.SetValue("EffectiveDate", CDate(EffectiveDate))
        C.Stamp(True)
        Return C.Insert()
    End Function

    ''' <summary>Removes both rows of the relation LinkID; returns the number of rows removed (0 and ErrMsg when none).</summary>
    Public Function RelationshipRemove(LinkID As Object, Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim n As Integer = NonQuery("DELETE FROM tblCtcRelationships WHERE LinkID = @LinkID", "@LinkID", ToInt(LinkID))
            If n <= 0 Then ErrMsg = "Relationship " & Convert.ToString(LinkID) & " not found."
            Return n
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

#End Region

#Region "Mail"

    ''' <summary>The default sender from web.config's appSettings DefaultFromAddress and DefaultFromName.</summary>
    Public Function GetDefaultEmailSettings() As EmailSettings
        Return New EmailSettings With {
            .DefaultFromAddress = If(ConfigurationManager.AppSettings("DefaultFromAddress"), ""),
            .DefaultFromName = If(ConfigurationManager.AppSettings("DefaultFromName"), "")}
    End Function

    ''' <summary>
    ''' Sends a mail with System.Net.Mail through web.config's smtp settings (a pickup directory given as "~/..." is
    ''' taken under the site). Sender is "address|name" (empty: the default sender); To, Cc and Bcc are comma- or
    ''' semicolon-separated. Returns True; on failure puts the reason into Status and returns False.
    ''' </summary>
    Public Function SendEmail5(Subject As String, Body As String, Sender As String, ToList As String,
                               Optional CcList As String = "", Optional BccList As String = "",
                               Optional SenderRoleID As Integer = 0, Optional ByRef Status As String = Nothing) As Boolean
        Try
            Using msg As New MailMessage()
                Dim addr As String = "", name As String = ""
                Dim parts() As String = If(Sender, "").Split("|"c)
                addr = Trim(parts(0))
                If parts.Length > 1 Then name = Trim(parts(1))
                If addr.Length = 0 Then
                    Dim d As EmailSettings = GetDefaultEmailSettings()
                    addr = d.DefaultFromAddress
                    If name.Length = 0 Then name = d.DefaultFromName
                End If
                If Trim(addr).Length = 0 Then
                    Status = "No sender address."
                    Return False
                End If
                msg.From = If(name.Length > 0, New MailAddress(addr, name), New MailAddress(addr))
                AddAddresses(msg.To, ToList)
                AddAddresses(msg.CC, CcList)
                AddAddresses(msg.Bcc, BccList)
                If msg.To.Count + msg.CC.Count + msg.Bcc.Count = 0 Then
                    Status = "No recipient."
                    Return False
                End If
                msg.Subject = If(Subject, "")
                msg.Body = If(Body, "")
                msg.IsBodyHtml = Text.RegularExpressions.Regex.IsMatch(msg.Body, "<\s*/?\s*(html|body|p|br|div|table|b|i|a)\b", Text.RegularExpressions.RegexOptions.IgnoreCase)
                Using client As SmtpClient = CreateSmtpClient()
                    client.Send(msg)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Status = ex.Message
            Return False
        End Try
    End Function

    Private Sub AddAddresses(list As MailAddressCollection, Addresses As String)
        For Each a As String In If(Addresses, "").Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            If Trim(a).Length > 0 Then list.Add(New MailAddress(Trim(a)))
        Next
    End Sub

    ' An SmtpClient set from system.net/mailSettings/smtp; a pickup directory given as "~/..." or relative is resolved
    ' under the site (HostingEnvironment.MapPath when in ASP.NET, else the AppDomain's base directory) and created.
    Private Function CreateSmtpClient() As SmtpClient
        Dim client As New SmtpClient()
        Dim cfg As SmtpSection = TryCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
        If cfg IsNot Nothing AndAlso cfg.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
            Dim dir As String = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
            If String.IsNullOrEmpty(dir) Then dir = "~/App_Data/Mail"
            dir = ResolvePath(dir)
            Directory.CreateDirectory(dir)
            client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
            client.PickupDirectoryLocation = dir
        ElseIf cfg IsNot Nothing AndAlso cfg.DeliveryMethod = SmtpDeliveryMethod.Network AndAlso cfg.Network IsNot Nothing AndAlso Not String.IsNullOrEmpty(cfg.Network.Host) Then
            client.Host = cfg.Network.Host
            client.Port = cfg.Network.Port
        End If
        Return client
    End Function

    Friend Function ResolvePath(p As String) As String
        If p.StartsWith("~") Then
            If System.Web.Hosting.HostingEnvironment.IsHosted Then
                Return System.Web.Hosting.HostingEnvironment.MapPath(p)
            End If
            p = p.TrimStart("~"c).TrimStart("/"c, "\"c)
        End If
        If Path.IsPathRooted(p) Then Return p
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p.Replace("/"c, Path.DirectorySeparatorChar)))
    End Function

#End Region

End Module

''' <summary>The default sender (GetDefaultEmailSettings).</summary>
Public Class EmailSettings
    Public Property DefaultFromAddress As String = ""
    Public Property DefaultFromName As String = ""
End Class
