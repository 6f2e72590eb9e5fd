' Stand-in for the host application's iContact library: iContact2, creating and updating person and role entities
' (JSON.ashx's UpdateProfile). An update argument passed as Nothing leaves its column alone.

Public Module iContact2

    ''' <summary>
    ''' Adds a person (tblCtcPersons, EntityType 'I') and returns its PersonID; 0 with the reason in ErrMsg on failure
    ''' (an EntityKey another person has is refused unless AllowDuplicateKey). An empty DisplayName is made of
    ''' last, first and middle name.
    ''' </summary>
    Public Function CreatePersonEntity(EntityKey As String, Title As String, FirstName As String, MiddleName As String,
                                       LastName As String, OtherName As String, Suffix As String, DisplayName As String,
                                       Sex As String, BirthdayDD As Object, BirthdayMM As Object, BirthdayYY As Object,
                                       Optional Remarks As String = Nothing, Optional LoginID As Integer = 0,
                                       Optional AllowDuplicateKey As Boolean = False, Optional EntityKeyType As String = Nothing,
                                       Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            If Not AllowDuplicateKey AndAlso EntityKeyTaken(EntityKey, 0) Then
                ErrMsg = "The ID " & Trim(EntityKey) & " belongs to another person."
                Return 0
            End If
            If Len(Trim(If(DisplayName, ""))) = 0 Then
                DisplayName = Trim(Trim(If(LastName, "") & " " & If(FirstName, "")) & " " & If(MiddleName, ""))
            End If
            If Len(Trim(If(DisplayName, ""))) = 0 Then
                ErrMsg = "A name is required."
                Return 0
            End If
            Dim C As New ColumnValues("tblCtcPersons")
            AddPersonColumns(C, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY)
            C.TextOrNull("EntityKey", EntityKey)
            C.Text("EntityKeyType", EntityKeyType)
            C.Text("Remarks", Remarks)
            C.Text("PersonRemarks", Remarks)
            If LoginID > 0 Then C.SetValue("LoginID", LoginID)
            C.SetValue("EntityType", "I")
            C.Stamp(True)
            Dim PersonID As Integer = C.Insert()
            If PersonID <= 0 Then ErrMsg = "The person could not be added."
            Return PersonID
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Adds a role (tblCtcRoles) for a person and returns its RoleID; 0 with ErrMsg on failure. A role without
    ''' Organisation is the person's personal role; a second one is refused unless AllowSecondPersonalRole.
    ''' </summary>
    Public Function CreateRoleEntity(PersonID As Integer, Organisation As String, Designation As String, Department As String,
                                     Address As String, City As String, State As String, Country As String, PostalCode As String,
                                     Tel1 As String, Tel2 As String, Fax As String, Mobile As String, Email1 As String, Email2 As String,
                                     Website1 As String, Website2 As String, Optional InfoID As Integer = 0,
                                     Optional AddrP1 As String = Nothing, Optional AddrP2 As String = Nothing,
                                     Optional AddrP3 As String = Nothing, Optional AddrP4 As String = Nothing,
                                     Optional AddrP5 As String = Nothing, Optional Remarks As String = Nothing,
                                     Optional CreatedBy As Integer = 0, Optional AllowSecondPersonalRole As Boolean = False,
                                     Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            If ToInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE PersonID = @PersonID", "@PersonID", PersonID)) = 0 Then
                ErrMsg = "Person " & PersonID & " not found."
                Return 0
            End If
            If Len(Trim(If(Organisation, ""))) = 0 AndAlso Not AllowSecondPersonalRole AndAlso GetPersonalRoleID(PersonID) > 0 Then
                ErrMsg = "Person " & PersonID & " already has a personal role."
                Return 0
            End If
            Dim C As New ColumnValues("tblCtcRoles")
            C.SetValue("PersonID", PersonID)
            AddRoleColumns(C, If(Organisation, ""), If(Designation, ""), If(Department, ""), City, State, Country, PostalCode,
                           Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, If(InfoID > 0, CObj(InfoID), Nothing))
            C.Text("Address", Address)
            AddAddrParts(C, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5)
            C.Text("Remarks", Remarks)
            C.Stamp(True)
            If CreatedBy > 0 Then C.SetValue("CreatedBy", CreatedBy)
            Dim RoleID As Integer = C.Insert()
            If RoleID <= 0 Then ErrMsg = "The role could not be added."
            Return RoleID
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Updates a person; > 0 on success, else 0 with ErrMsg. StampModified sets ModifiedBy/ModifiedDate.</summary>
    Public Function UpdatePersonEntity(PersonID As Integer, Optional EntityKey As Object = Nothing, Optional EntityKeyType As Object = Nothing,
                                       Optional Title As Object = Nothing, Optional FirstName As Object = Nothing,
                                       Optional MiddleName As Object = Nothing, Optional LastName As Object = Nothing,
                                       Optional Suffix As Object = Nothing, Optional DisplayName As Object = Nothing,
                                       Optional OtherName As Object = Nothing, Optional Sex As Object = Nothing,
                                       Optional BirthdayDD As Object = Nothing, Optional BirthdayMM As Object = Nothing,
                                       Optional BirthdayYY As Object = Nothing, Optional Remarks As Object = Nothing,
                                       Optional LoginID As Object = Nothing, Optional StampModified As Boolean = True,
                                       Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim C As New ColumnValues("tblCtcPersons")
            AddPersonColumns(C, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY)
            C.TextOrNull("EntityKey", EntityKey)
            C.Text("EntityKeyType", EntityKeyType)
            C.Text("Remarks", Remarks)
            C.Text("PersonRemarks", Remarks)
            C.Number("LoginID", LoginID)
            Return WritePerson(PersonID, C, EntityKey, ErrMsg, StampModified)
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Updates a role; > 0 on success, else 0 with ErrMsg. StampModified sets ModifiedBy/ModifiedDate.</summary>
    Public Function UpdateRoleEntity(RoleID As Integer, Optional PersonID As Object = Nothing,
                                     Optional Organisation As Object = Nothing, Optional Designation As Object = Nothing,
                                     Optional Department As Object = Nothing, Optional Address As Object = Nothing,
                                     Optional AddrP1 As Object = Nothing, Optional AddrP2 As Object = Nothing,
                                     Optional AddrP3 As Object = Nothing, Optional AddrP4 As Object = Nothing,
                                     Optional AddrP5 As Object = Nothing,
                                     Optional City As Object = Nothing, Optional State As Object = Nothing,
                                     Optional Country As Object = Nothing, Optional PostalCode As Object = Nothing,
                                     Optional Tel1 As Object = Nothing, Optional Tel2 As Object = Nothing,
                                     Optional Fax As Object = Nothing, Optional Mobile As Object = Nothing,
                                     Optional Email1 As Object = Nothing, Optional Email2 As Object = Nothing,
                                     Optional Website1 As Object = Nothing, Optional Website2 As Object = Nothing,
                                     Optional InfoID As Object = Nothing, Optional StampModified As Boolean = True,
                                     Optional ByRef ErrMsg As String = Nothing) As Integer
        Try
            Dim C As New ColumnValues("tblCtcRoles")
            If PersonID IsNot Nothing AndAlso ToInt(PersonID) > 0 Then C.SetValue("PersonID", ToInt(PersonID))
            AddRoleColumns(C, Organisation, Designation, Department, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID)
            C.Text("Address", Address)
            AddAddrParts(C, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5)
            Return WriteRole(RoleID, C, ErrMsg, StampModified)
        Catch ex As Exception
            ErrMsg = ex.Message
            Return 0
        End Try
    End Function

End Module
