Imports System.Web
Imports System.Web.Services
Imports iContact
Imports IGWebAppSecure
Imports System.ComponentModel
Imports System.Web.SessionState
Imports EmailSettings
Imports JsonFx
Imports JsonFx.Json

''' <summary>
''' Answers AJAX calls for person profiles, role tags, relationships, groups, lookups and uploaded
''' files; each request names its operation in the Action parameter. The handler implements
''' IReadOnlySessionState, so it can read session state but not change it. Results go back through
''' SendJSON or SendJSON_Dynamic.
''' </summary>
Public Class JSON : Implements System.Web.IHttpHandler, IReadOnlySessionState
    ''' <summary>
    ''' Built in the constructor. IsReusable returns False, so ASP.NET makes a new handler for each
    ''' request and this reader is never shared between requests.
    ''' </summary>
    Private JR As JsonReader
    Public Sub New()
        JR = New JsonReader()
    End Sub
    ''' <summary>
    ''' Entry point for every request. PreprocessWebPart first fills Data from the request. Action
    ''' then picks one private method, and that method writes the response itself. When Action
    ''' matches no Case, nothing is written here.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' The called methods set no error handler of their own. An exception raised anywhere in
        ' the dispatch, including deep inside a called method, therefore comes back to the
        ' ProcessRequest_Error label below.
        On Error GoTo ProcessRequest_Error
        Dim Data As Object = Nothing
        ' Data is filled by this call. When the call returns False the handler stops before any
        ' Action is looked at, and this method writes no answer of its own.
        If modJSON.PreprocessWebPart(context, Data, True, False, False) = False Then
            Exit Sub
        End If
        Dim PersonID As Integer
        ' Action is read from Request.Params, which covers both the query string and form fields.
        ' The names are compared exactly as listed, so the client must send the same spelling.
        Select Case context.Request.Params("Action")
            Case "GetGroups"
                GetGroups(Data)
            Case "GenMinistry"
                GenMinistry()
            Case "UpdateProfile"
                ' Write actions also receive the raw posted "data" form field. The methods only
                ' log that raw JSON and work from the parsed Data.
                UpdateProfile(Data, context.Request.Form("data"))
            Case "UpdateOtherDetails"
                UpdateOtherDetails(Data, context.Request.Form("data"))
            Case "GenNationality"
                GenNationality()
            Case "GenCountries"
                GenCountries()
            Case "GetProfile"
                ' Both of these Cases end in GetProfile. The Boolean picks the view that hides the
                ' entity key (True) or the one that shows it (False).
                GetProfile(Data, False)
            Case "GetProfileHideEntityKey"
                GetProfile(Data, True)
            Case "GetProfileHideEntityKeyIfNotSelfOrAdmin"
                ' PersonID here only decides which GetProfile form to use. GetProfile works out
                ' the person again from Data by itself.
                If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
                    PersonID = modData.NZInt(Data.PID, 0)
                Else
                    PersonID = IGWebAppSecure.Main.GetCurrentEntityID()
                End If
                ' The SQL function gets the current login ID and the person ID as numbers. Any
                ' nonzero result counts as True in this If. For example, a result of 1 calls
                ' GetProfile(Data, False) and shows the full key; 0 or no row hides it.
                If modData.NZInt(modData.ExecSQLScalar("SELECT [dbo].[fnCtc_IsSelfOrSecurityAdmin](" & IGWebAppSecure.Main.GetCurrentLoginID() & ", " & PersonID & ") AS RetVal", , , ""), 0) Then
                    GetProfile(Data, False)
                Else
                    GetProfile(Data, True)
                End If
            Case "GetRelationSetup"
                GetRelationSetup(Data)
            Case "GetFamilyRelationship"
                GetFamilyRelationship(Data)
            Case "GetRoles"
                GetRoles(Data)
            Case "GetRoles2"
                GetRoles2(Data)
            Case "GetMaStats"
                GetMaStats()
            Case "SaveAttachment"
                ' SaveAttachment gets the whole context rather than Data. It reads Request.Files
                ' and runs the preprocessing step again on its own.
                SaveAttachment(context)
            Case "UserAutoComplete"
                UserAutoComplete(Data)
            Case "SaveRelation"
                SaveRelation(Data, context.Request.Form("data"))
            Case "DeleteRelation"
                DeleteRelation(Data)
            Case "UpdateRoleTag"
                UpdateRoleTag(Data, context.Request.Form("data"))
            Case "DeleteRoleTag"
                DeleteRoleTag(Data)
            Case "GetTagnameByRoleID"
                GetTagnameByRoleID(Data)
            Case "GetAddressFromPostalCode" ' Retrieve address from country postalcode
                ' Looks up address parts for a country and postal code and sends them back as one
                ' serialised object.
                GetAddressFromPostalCode(Data)
        End Select

        ' Ends the normal path. Without it, every request would run on into the error block and
        ' send an error after its real answer.
        Exit Sub
ProcessRequest_Error:
        ' The log line records the error number, description, full error text and the Action. Use
        ' it to trace which operation failed.
        modSupport.ModuleLog("Error in VelsaVel.JSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Action:" & context.Request.Params("Action") & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify)
        ' The client only ever sees this generic message with SQLGeneralError. The details stay in
        ' the log.
        SendJSON(ResultCodes.SQLGeneralError,
                 "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET build a new handler for each request, so the JR field never
            ' crosses requests.
            Return False
        End Get
    End Property
    ' ======================================================================
    ' Class: HasPersonPermission - whether the signed-in login may act on the person; if not, the answer says so
    Private Function HasPersonPermission(ByVal PersonID As Integer, ByVal Perm As iContact.Permission) As Boolean
        ' Returns True at once when iContact grants the permission. When it refuses, this method
        ' sends the GeneralError answer itself. Callers therefore just Exit Sub on False and must
        ' not send a second response.
        If iContact.HavePersonPermission(PersonID, Perm) Then Return True
        SendJSON(ResultCodes.GeneralError, "You do not have permission for this record.")
        Return False
    End Function
    ' ======================================================================
    ' Class: UpdateProfile
    Private Sub UpdateProfile(ByRef Data As Object, ByVal RAW_JSON As String)
        ' Each field starts as Nothing. A field the client leaves out of Data.Details is passed on
        ' as Nothing to the create and update calls below.
        Dim Title As String = Nothing
        Dim FirstName As String = Nothing
        Dim MiddleName As String = Nothing
        Dim LastName As String = Nothing
        Dim OtherName As String = Nothing
        Dim DisplayName As String = Nothing
        Dim Suffix As String = Nothing
        Dim EntityKey As String = Nothing
        Dim EntityKeyType As String = Nothing
        Dim BirthdayDD As String = Nothing
        Dim BirthdayMM As String = Nothing
        Dim BirthdayYY As String = Nothing
        Dim Sex As String = Nothing
        Dim Passport As String = Nothing
        Dim PassportExpiry As String = Nothing
        Dim EstBirthdayYY As String = Nothing
        Dim PersonRemarks As String = Nothing
        Dim Organisation As String = Nothing
        Dim Designation As String = Nothing
        Dim Department As String = Nothing
        Dim Address As String = Nothing
        Dim City As String = Nothing
        Dim State As String = Nothing
        Dim Country As String = Nothing
        Dim PostalCode As String = Nothing
        Dim Tel1 As String = Nothing
        Dim Tel2 As String = Nothing
        Dim Fax As String = Nothing
        Dim Mobile As String = Nothing
        Dim Email1 As String = Nothing
        Dim Email2 As String = Nothing
        Dim Website1 As String = Nothing
        Dim Website2 As String = Nothing
        Dim AddrP1 As String = Nothing
        Dim AddrP2 As String = Nothing
        Dim AddrP3 As String = Nothing
        Dim AddrP4 As String = Nothing
        Dim AddrP5 As String = Nothing
        Dim MemberType As String = Nothing
        Dim MemberNo As String = Nothing
        Dim MaStat As String = Nothing
        Dim MarrNo As String = Nothing
        Dim MarrDate As String = Nothing
        Dim MarrBy As String = Nothing
        Dim ROMDate As String = Nothing
        Dim BapNo As String = Nothing
        Dim BapDate As String = Nothing
        Dim BapBy As String = Nothing
        Dim BapAs As String = Nothing
        Dim BapCName As String = Nothing
        Dim BapMode As String = Nothing
        Dim ConDate As String = Nothing
        Dim ConBy As String = Nothing
        Dim ConVenue As String = Nothing
        Dim DecDate As String = Nothing
        Dim SalDate As String = Nothing
        Dim RestDate As String = Nothing
        Dim EntryDate As String = Nothing
        Dim EntryType As String = Nothing
        Dim EffFrom As String = Nothing
        Dim EffTo As String = Nothing
        Dim TransInDate As String = Nothing
        Dim TransOutDate As String = Nothing
        Dim RemovedDate As String = Nothing
        Dim WithdrawalDate As String = Nothing
        Dim TransferChurch As String = Nothing
        Dim MemRemarks As String = Nothing
        Dim GroupName2 As String = Nothing
        Dim GroupName4 As String = Nothing
        Dim GroupType As String = Nothing
        Dim pwd As String = Nothing
        Dim Confirmpwd As String = Nothing
        Dim Congregation As String = Nothing
        Dim CongregationName As String = Nothing

        ' Data.Details is an array of entries, each with FieldName and FieldData. For an empty
        ' array UBound returns -1, so the loop does not run. If Details is missing entirely, the
        ' late-bound access raises an error, and ProcessRequest handles it.
        For iCnt As Integer = 0 To UBound(Data.Details, 1)
            ' Every entry is logged by index and name before it is used. This log is the main
            ' record of what the client actually sent.
            ModuleLog("Data.Details " & iCnt)
            ModuleLog("Data.Details(iCnt).FieldName " & Data.Details(iCnt).FieldName)
            Dim strFieldName As String = modData.NZStr(Data.Details(iCnt).FieldName, "")
            ' The two password fields are logged as asterisks. Every other field value goes into
            ' the log in full.
            If strFieldName = "pwd" OrElse strFieldName = "Confirmpwd" Then
                ModuleLog("Data.Details(iCnt).FieldData ********")
            Else
                ModuleLog("Data.Details(iCnt).FieldData " & modData.NZStr(Data.Details(iCnt).FieldData, ""))
            End If
            ' Each known FieldName is copied into its local. Unknown names are skipped, and if a
            ' name repeats, the later entry wins. The Case below reads "Groupname4" with a
            ' lowercase n; under default binary comparison the client must send exactly that
            ' casing.
            Select Case Data.Details(iCnt).FieldName
                Case "Title" : Title = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "FirstName" : FirstName = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MiddleName" : MiddleName = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "LastName" : LastName = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "DisplayName" : DisplayName = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "OtherName" : OtherName = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Suffix" : Suffix = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "EntityKey" : EntityKey = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "EntityKeyType" : EntityKeyType = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BirthdayDD" : BirthdayDD = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BirthdayMM" : BirthdayMM = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BirthdayYY" : BirthdayYY = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Sex" : Sex = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Passport" : Passport = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "PassportExpiry" : PassportExpiry = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "EstBirthdayYY" : EstBirthdayYY = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "PersonRemarks" : PersonRemarks = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Organisation" : Organisation = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Designation" : Designation = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Department" : Department = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Address" : Address = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "City" : City = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "State" : State = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Country" : Country = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "PostalCode" : PostalCode = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Tel1" : Tel1 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Tel2" : Tel2 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Fax" : Fax = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Mobile" : Mobile = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Email1" : Email1 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Email2" : Email2 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Website1" : Website1 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Website2" : Website2 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "AddrP1" : AddrP1 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "AddrP2" : AddrP2 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "AddrP3" : AddrP3 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "AddrP4" : AddrP4 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "AddrP5" : AddrP5 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MemberType" : MemberType = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MemberNo" : MemberNo = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MaStat" : MaStat = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MarrNo" : MarrNo = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MarrDate" : MarrDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MarrBy" : MarrBy = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "ROMDate" : ROMDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BapNo" : BapNo = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BapDate" : BapDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BapBy" : BapBy = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BapAs" : BapAs = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BapCName" : BapCName = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "BapMode" : BapMode = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "ConDate" : ConDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "ConBy" : ConBy = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "ConVenue" : ConVenue = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "DecDate" : DecDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "SalDate" : SalDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "RestDate" : RestDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "EntryDate" : EntryDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "EntryType" : EntryType = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "EffFrom" : EffFrom = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "EffTo" : EffTo = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "TransInDate" : TransInDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "TransOutDate" : TransOutDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "RemovedDate" : RemovedDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "WithdrawalDate" : WithdrawalDate = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "TransferChurch" : TransferChurch = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "MemRemarks" : MemRemarks = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "GroupName2" : GroupName2 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Groupname4" : GroupName4 = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "pwd" : pwd = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Confirmpwd" : Confirmpwd = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "Congregation" : Congregation = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "CongregationName" : CongregationName = modData.NZStr(Data.Details(iCnt).FieldData, "")
                Case "GroupType" : GroupType = modData.NZStr(Data.Details(iCnt).FieldData, "")
            End Select
        Next
        ' strRetMsg collects messages from the iContact2 create calls. This method does not send
        ' that text back.
        Dim strRetMsg As String = ""
        Dim RoleID As Integer = 0
        ' Whichever way the If below goes, it replaces this starting value.
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        ' With a PID, that person is edited. A PID of 0 or a non-numeric PID gives 0, which skips
        ' the permission check and leads into the create branch below. Without a PID, the current
        ' entity is edited.
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
            ' Edit permission is checked only for an existing person (PersonID > 0). A zero ID
            ' means a new record, and there is no one yet to check against.
            If PersonID > 0 AndAlso Not HasPersonPermission(PersonID, iContact.Permission.Edit) Then Exit Sub
        Else
            PersonID = IGWebAppSecure.Main.GetCurrentEntityID()
        End If
        ' PersonID 0 or less means a new person. A new person is created only if no role in
        ' vwCtcPRoles already carries the sent EntityKey. An existing key ends with "Error
        ' updating".
        If PersonID <= 0 Then
            ' SELECT TOP 1 1 gives 1 when a role with that EntityKey exists. With no row the value
            ' reaches the comparison as 0, and the insert path runs.
            If modData.NZInt(modData.ExecSQLScalar("SELECT TOP 1 1 FROM vwCtcPRoles WHERE EntityKey = " & modData.SQLQuotes(EntityKey, modData.DBType.DBStringN)), 0) = 0 Then
                'Insert new user if the relevant info not found.
                PersonID = iContact2.CreatePersonEntity(EntityKey, Title, FirstName, MiddleName, LastName, OtherName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, PersonRemarks, 0, False, "Default", strRetMsg)
                If PersonID > 0 Then
                    ' The RoleID returned here is the role whose tags are replaced below.
                    RoleID = iContact2.CreateRoleEntity(PersonID, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, 0, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, Nothing, 0, False, strRetMsg)
                    Dim iNewID As Integer
                    ' The login is made from EntityKey, DisplayName, the fixed code "A" and pwd.
                    ' The next UPDATE writes the returned ID into tblCtcPersons.LoginID, which
                    ' ties the new login to the new person.
                    iNewID = IGWebAppSecure.Main.AddNewUser(EntityKey, DisplayName, "A", pwd)
                    modData.ExecSQLScalar("UPDATE tblCtcPersons SET LoginID=" & iNewID & " WHERE PersonID=" & PersonID)
                    ' The new person gets a membership row carrying the sent MaStat.
                    modData.ExecSQLNonQuery("INSERT INTO tblCtcMembership (PersonID, MaStat) VALUES (" & PersonID & ", " & modData.SQLQuotes(MaStat, modData.DBType.DBStringN) & ");")
                    Dim sSQL As String = Nothing
                    ' The DELETE removes every tag of this role that belongs to a group of the
                    ' chosen type, and the INSERT adds CongregationName as the new tag. The type
                    ' is GroupType when one is sent, otherwise 'Congregation'. Example: role 15
                    ' holds tag X in a Congregation group and CongregationName is Y with no
                    ' GroupType, so X is deleted and Y is inserted.
                    If Len(GroupType) > 0 Then
                        sSQL = "DELETE FROM tblCtcRoleTags WHERE TagName IN (SELECT GR.TagName FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName " & _
                                "INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE RoleID = " & RoleID & " AND GroupType = " & modData.SQLQuotes(modData.NZStr(GroupType, ""), modData.DBType.DBStringN) & ") " & _
                                "AND RoleID = " & RoleID & "; " & _
                                "INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate) VALUES (" & RoleID & ", " & modData.SQLQuotes(modData.NZStr(CongregationName, ""), modData.DBType.DBStringN) & ", " & IGWebAppSecure.Main.GetCurrentLoginID() & ", GETDATE());"
                    Else
                        ' Same batch as above, with the group type fixed to 'Congregation' because
                        ' no GroupType was sent.
                        sSQL = "DELETE FROM tblCtcRoleTags WHERE TagName IN (SELECT GR.TagName FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName " & _
                               "INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE RoleID = " & RoleID & " AND GroupType = " & "'Congregation'" & ") " & _
                               "AND RoleID = " & RoleID & "; " & _
                               "INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate) VALUES (" & RoleID & ", " & modData.SQLQuotes(modData.NZStr(CongregationName, ""), modData.DBType.DBStringN) & ", " & IGWebAppSecure.Main.GetCurrentLoginID() & ", GETDATE());"
                    End If
                    ' The full delete-and-insert batch is logged before it runs.
                    ModuleLog("Deletion of congregation roletag: " & sSQL)
                    ' The DELETE and the INSERT go to the database as one batch in a single call.
                    modData.ExecSQLNonQuery(sSQL)
                End If
            Else
                ' The EntityKey already belongs to a role, so no second person is created with it.
                SendJSON(ResultCodes.GeneralError, "Error updating", "Error")
                Exit Sub
            End If
        Else
            ' The existing person's name, sex, birthday and remarks are updated from the collected
            ' fields.
            iContact2.UpdatePersonEntity(PersonID, EntityKey, Nothing, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, PersonRemarks, Nothing, True, Nothing)
            ' The personal role is the person's role with an empty or null Organisation. The same
            ' rule picks the role in every method of this handler that needs one.
            RoleID = modData.ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE PersonID = " & modData.SQLQuotes(PersonID, modData.DBType.DBNumeric) & " AND LEN(ISNULL(Organisation, '')) = 0;")

            ' Update Role data
            iContact2.UpdateRoleEntity(RoleID, Nothing, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, Nothing, True, Nothing)

            ' Update my membership data
            modData.ExecSQLNonQuery("UPDATE tblCtcMembership SET MaStat = " & modData.SQLQuotes(MaStat, modData.DBType.DBStringN) & " WHERE PersonID = " & PersonID & "; " & _
                                    "IF @@ROWCOUNT = 0 BEGIN INSERT INTO tblCtcMembership (PersonID, MaStat) VALUES (" & PersonID & ", " & modData.SQLQuotes(MaStat, modData.DBType.DBStringN) & "); END ")

            Dim sSQL As String = Nothing
            ' Same tag replacement as in the create branch, now applied to the existing personal
            ' role.
            If Len(GroupType) > 0 Then
                sSQL = "DELETE FROM tblCtcRoleTags WHERE TagName IN (SELECT GR.TagName FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName " & _
                                "INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE RoleID = " & RoleID & " AND GroupType =" & modData.SQLQuotes(modData.NZStr(GroupType, ""), modData.DBType.DBStringN) & ") " & _
                                "AND RoleID = " & RoleID & "; " & _
                                "INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate) VALUES (" & RoleID & ", " & modData.SQLQuotes(modData.NZStr(CongregationName, ""), modData.DBType.DBStringN) & ", " & IGWebAppSecure.Main.GetCurrentLoginID() & ", GETDATE());"
            Else
                sSQL = "DELETE FROM tblCtcRoleTags WHERE TagName IN (SELECT GR.TagName FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName " & _
                               "INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE RoleID = " & RoleID & " AND GroupType = " & "'Congregation'" & ") " & _
                               "AND RoleID = " & RoleID & "; " & _
                               "INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate) VALUES (" & RoleID & ", " & modData.SQLQuotes(modData.NZStr(CongregationName, ""), modData.DBType.DBStringN) & ", " & IGWebAppSecure.Main.GetCurrentLoginID() & ", GETDATE());"
            End If
            ModuleLog("Deletion of congregation roletag: " & sSQL)
            modData.ExecSQLNonQuery(sSQL)
        End If
        ' Both the create path and the update path end with this success message.
        SendJSON(ResultCodes.Success, "Profile updated! Thank you.")
    End Sub
    ' ======================================================================
    ' Class: UpdateOtherDetails
    Private Sub UpdateOtherDetails(ByVal Data As Object, ByVal RAW_JSON As String)
        Dim strSQL As String = String.Empty
        Dim strRetMsg As String = String.Empty
        Dim blnOK As Boolean = True
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
            ' The Edit permission check runs only when a PID is sent. Without one, the current
            ' person's own data is written.
            If Not HasPersonPermission(PersonID, iContact.Permission.Edit) Then Exit Sub
        End If
        ' The role is found with the empty-Organisation rule. When no role matches, the result is
        ' 0.
        Dim RoleID As Integer = modData.NZInt(modData.ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE PersonID  = " & PersonID & " AND LEN(ISNULL(Organisation, '')) = 0;"), 0)
        ModuleLog("Role Data for RoleID " & RoleID & ": " & RAW_JSON, SeverityLvl.InfoOnly)
        For iCnt As Integer = 0 To UBound(Data.OtherDetails, 1)
            ' The batch updates the row for this RoleID and FieldName. If no row was touched, it
            ' inserts one stamped with the current login. It ends with SELECT @RetMsg, which is
            ' empty when the write succeeds.
            strSQL = "DECLARE @RetMsg nvarchar(500); " & _
                     "SELECT @RetMsg = ''; " & _
                     "UPDATE tblCtcRoleData " & _
                     "SET FieldData = " & modData.SQLQuotes(modData.NZStr(Data.OtherDetails(iCnt).FieldData, ""), modData.DBType.DBStringN) & ", ModifiedDate = GETDATE() " & _
                     "WHERE RoleID = " & RoleID & " AND FieldName = " & modData.SQLQuotes(modData.NZStr(Data.OtherDetails(iCnt).FieldName, ""), modData.DBType.DBStringN) & "; " & _
                     "IF @@ROWCOUNT = 0 BEGIN " & _
                     "INSERT INTO tblCtcRoleData (RoleID, FieldName, CreatedBy, CreatedDate, FieldData) " & _
                     "VALUES (" & RoleID & ", " & modData.SQLQuotes(modData.NZStr(Data.OtherDetails(iCnt).FieldName, ""), modData.DBType.DBStringN) & ", " & IGWebAppSecure.Main.GetCurrentLoginID() & ", GETDATE(), " & modData.SQLQuotes(modData.NZStr(Data.OtherDetails(iCnt).FieldData, ""), modData.DBType.DBStringN) & "); " & _
                     "IF @@ROWCOUNT = 0 BEGIN SET @RetMsg = 'Error creating new records for other details'; RETURN; END " & _
                     "END " & _
                     "SELECT @RetMsg;"

            ' A non-empty @RetMsg is the failure signal. It stops the loop, so any entries after
            ' the failing one are not written.
            strRetMsg = modData.ExecSQLScalar(strSQL)
            If Not String.IsNullOrEmpty(strRetMsg) Then
                SendJSON(ResultCodes.SQLGeneralError, strRetMsg)
                blnOK = False
                Exit For
            End If
        Next
        ' Success is sent only when the loop ran to the end with blnOK still True.
        If blnOK Then SendJSON(ResultCodes.Success) Else SendJSON(ResultCodes.SQLGeneralError, strRetMsg)
    End Sub
    ' ======================================================================
    ' Class: GetTagnameByRoleID
    Private Sub GetTagnameByRoleID(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
        End If
        Dim roleid As Integer = modData.NZInt(modData.ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE PersonID = " & PersonID & " AND LEN(ISNULL(Organisation, '')) = 0;"), 0)
        ' The TagNameMask lookup switches between two query forms. Its LookupKey is read as a
        ' Boolean, and a missing row means False.
        Dim UseTagMask As Boolean = modData.NZBool(modData.ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"), False)
        If UseTagMask = True Then
            ' Masked form: the group-role label is shown when there is one, otherwise the raw tag.
            ' SlashPos is actually the position of '(' in that text. Tags containing '(' sort
            ' first, then by DispOrder, then by name. FullTagName always carries the raw tag.
            strSQL = "SELECT CHARINDEX('(',ISNULL(label,RT.TagName)) AS SlashPos, ISNULL(label,RT.TagName) as TagName,ISNULL(vwCtcGroupRoles.Tagname,RT.Tagname) as roletag, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & modData.NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",RT.TagName,2) AS CanEdit, RT.TagName AS FullTagName, GroupType " & _
                     "FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName  LEFT OUTER JOIN vwCtcGroupRoles ON TN.TagName = vwCtcGroupRoles.TagName INNER JOIN tblCtcGroups G ON vwCtcGroupRoles.GroupID = G.GroupID " & _
                     "WHERE RoleID = " & roleid & " " & _
                     "ORDER BY CHARINDEX('(',ISNULL(Label,RT.TagName)) DESC, TN.DispOrder, ISNULL(Label,RT.TagName)"
        Else
            ' Plain form: SlashPos is the position of '\' in the tag. Example: "A\B" gives 2 and
            ' "Plain" gives 0, so with DESC the backslash tags come first, then DispOrder and name
            ' decide.
            strSQL = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & modData.NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",RT.TagName,2)  AS CanEdit, RT.TagName AS FullTagName, GroupType " & _
                    "FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID " & _
                    "WHERE RoleID = " & roleid & " " & _
                    "ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If
        Dim dt As DataTable = Nothing
        ' The query result is loaded into dt.
        modData.ExecSQLDR(strSQL, dt)

        ' The table is wrapped as the Tbl member of a dynamic object, the same return shape every
        ' list method here uses.
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: UpdateRoleTag
    Private Sub UpdateRoleTag(ByVal Data As Object, RAW_JSON As String)
        Dim strSQL As String = String.Empty
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
            If Not HasPersonPermission(PersonID, iContact.Permission.Edit) Then Exit Sub
        End If
        Dim roleid As Integer = modData.NZInt(modData.ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE PersonID = " & PersonID & " AND LEN(ISNULL(Organisation, '')) = 0;"), 0)
        strSQL = "SELECT TOP 1 1 FROM tblCtcRoleTags WHERE RoleID = " & roleid & " AND TagName = " & modData.SQLQuotes(modData.NZStr(Data.Tagname, ""), modData.DBType.DBStringN) & ";"
        ' The SELECT TOP 1 1 check gives 1 when the role already holds the tag, so the duplicate
        ' check runs before any insert.
        If modData.ExecSQLScalar(strSQL) = 1 Then
            SendJSON(ResultCodes.BadInput, "You are already in that role.")
            Exit Sub
        End If
        strSQL = "INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate) " & _
                "VALUES (" & roleid & ", " & modData.SQLQuotes(modData.NZStr(Data.Tagname, ""), modData.DBType.DBStringN) & ", " & _
                        IGWebAppSecure.Main.GetCurrentLoginID() & ", GETDATE()" & "); "
        ' The raw request JSON is logged next to the role it changes.
        ModuleLog("Role Tag for RoleID: " & roleid & ": " & RAW_JSON, SeverityLvl.InfoOnly)
        ' No inserted row counts as failure.
        If modData.ExecSQLNonQuery(strSQL) < 1 Then
            SendJSON(ResultCodes.SQLGeneralError, "Error inserting tagname into tblCtcRoleTags")
        Else
            SendJSON(ResultCodes.Success)
        End If
    End Sub
    ' ======================================================================
    ' Class: DeleteRoleTag
    Private Sub DeleteRoleTag(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
            If Not HasPersonPermission(PersonID, iContact.Permission.Edit) Then Exit Sub
        End If
        Dim roleid As Integer = modData.NZInt(modData.ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE PersonID = " & PersonID & " AND LEN(ISNULL(Organisation, '')) = 0;"), 0)
        strSQL = "DELETE FROM tblCtcRoleTags " & _
                 "WHERE RoleID=" & roleid & " AND TagName=" & modData.SQLQuotes(modData.NZStr(Data.TagName, ""), modData.DBType.DBStringN)
        ' Zero deleted rows, for example a tag the role does not hold, is reported as an error
        ' rather than success.
        If modData.ExecSQLNonQuery(strSQL) > 0 Then
            SendJSON(ResultCodes.Success)
        Else
            SendJSON(ResultCodes.SQLGeneralError, "Error deleting tagname from tblCtcRoleTags")
        End If
    End Sub
    ' ======================================================================
    ' Class: GetGroups
    Private Sub GetGroups(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        If Not modJSON.HasProperty(Data, "ParentGroupID") Then
            strSQL = "SELECT GroupID, GroupName, GroupDescription FROM tblCtcGroups"
        Else
            strSQL = "SELECT tblCtcGroups.GroupID, tblCtcGroups.GroupName, tblCtcGroups.GroupDescription, ChildLabel, SUBSTRING(ChildLabel, CHARINDEX(G2.GroupName, ChildLabel)+LEN(G2.GroupName), 999) AS 'SubChildLabel' FROM tblCtcGroups " & _
                    "INNER JOIN tblCtcGroupsLayout ON tblCtcGroups.GroupID = tblCtcGroupsLayout.ChildGroupID INNER JOIN tblCtcGroupHierarchy ON GroupID = tblCtcGroupHierarchy.ChildGroupID INNER JOIN tblCtcGroups G2 ON tblCtcGroupsLayout.ParentGroupID = G2.GroupID"
        End If
        If modJSON.HasProperty(Data, "GroupType") Then
            ' This GroupType filter supplies the only WHERE. The ParentGroupID clause below starts
            ' with AND, so a request that sends ParentGroupID must also send GroupType for the SQL
            ' to be complete.
            strSQL = strSQL & " WHERE tblCtcGroups.GroupType = " & modData.SQLQuotes(Data.GroupType, modData.DBType.DBStringN)
        End If
        If modJSON.HasProperty(Data, "ParentGroupID") Then
            strSQL = strSQL & " AND tblCtcGroupsLayout.ParentGroupID = " & modData.SQLQuotes(modData.NZInt(Data.ParentGroupID, 0), modData.DBType.DBNumeric)
        End If
        If modJSON.HasProperty(Data, "ParentGroupID") Then
            ' The sort adds one more character than SubChildLabel, so "North Zone A" sorts by
            ' "Zone A", without the leading space.
            strSQL = strSQL & " ORDER BY SUBSTRING(ChildLabel, CHARINDEX(G2.GroupName, ChildLabel)+LEN(G2.GroupName)+1, 999)"
        Else
            strSQL = strSQL & " ORDER BY tblCtcGroups.GroupName"
        End If
        ' The final query text is logged at DebugInfo level.
        ModuleLog(strSQL, SeverityLvl.DebugInfo)
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, "", retVal)
    End Sub
    ' ======================================================================
    ' Class: GenMinistry
    Private Sub GenMinistry()
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim strRetMsg As String = String.Empty
        strSQL = "SELECT GroupName FROM tblCtcGroups WHERE GroupType='Ministry'"
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, strRetMsg, retVal)
    End Sub
    ' ======================================================================
    ' Class: GenNationality
    Private Sub GenNationality()
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim strRetMsg As String = String.Empty
        strSQL = "SELECT Description FROM tblCtcLookup WHERE LookupCat='Nationality' ORDER BY Description"
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, strRetMsg, retVal)
    End Sub
    ' ======================================================================
    ' Class: GenCountries
    Private Sub GenCountries()
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim strRetMsg As String = String.Empty
        strSQL = "SELECT Description FROM tblCtcLookup WHERE LookupCat='Countries' ORDER BY Description"
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, strRetMsg, retVal)
    End Sub
    ' ======================================================================
    ' Class: GetProfile
    Private Sub GetProfile(ByVal Data As Object, ByVal HideID As Boolean)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        Dim GrpType As String = Nothing
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
            ' The View permission check runs only for a sent PID with HideID False. The hidden-key
            ' form and the current person's own profile skip it.
            If Not HideID AndAlso Not HasPersonPermission(PersonID, iContact.Permission.View) Then Exit Sub
        Else
            PersonID = IGWebAppSecure.Main.GetCurrentEntityID()
        End If
        If HideID Then
            ' A non-empty GrpType replaces 'Congregation' in the tag join. A role holding two tags
            ' of that group type returns two rows, one per tag.
            If modData.NZStr(modJSON.GetProperty(Data, "GrpType", True), "").Length > 0 Then
                GrpType = modData.NZStr(modJSON.GetProperty(Data, "GrpType", True), "")
                ' The four queries differ only in the view (hidden-key or full) and the group type
                ' used in the tmp2 join. The pivot, membership, photo and personal-role parts are
                ' the same in all four.
                strSQL = "SELECT PR.*, tmp.*, M.MaStat, GroupID, TagName, tmp3.FileID, tmp3.FilePath FROM vwCtcPRolesHideEntityKey PR " &
                         "LEFT JOIN (SELECT * FROM (SELECT RoleID, FieldName, FieldData FROM tblCtcRoleData) AS SourceTable " &
                         "PIVOT (MIN(FieldData) FOR FieldName IN ([ChildNo], [Profession], [Schools], [Nationality], [Passport], [PassportExpiry])) AS PivotTable) tmp " &
                         "ON PR.RoleID = tmp.RoleID LEFT JOIN tblCtcMembership M ON PR.PersonID = M.PersonID LEFT JOIN (SELECT GR.GroupID, RT.TagName, GroupName, RoleID FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = " &
                         "GR.TagName INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE GroupType = " &
                         modData.SQLQuotes(modData.NZStr(GrpType, ""), modData.DBType.DBStringN) & ") " &
                         "tmp2 ON tmp2.RoleID = PR.RoleID LEFT JOIN (SELECT UF.*,NF.InfoID FROM tblKBNuggetFiles NF LEFT JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID AND UF.FileName = 'Photo.jpg') " &
                         "tmp3 ON tmp3.InfoID = PR.InfoID AND tmp3.Filename = 'Photo.jpg' WHERE PR.PersonID = " & PersonID & _
                         " AND LEN(ISNULL(Organisation, '')) = 0;"
            Else
                strSQL = "SELECT PR.*, tmp.*, M.MaStat, GroupID, TagName, tmp3.FileID, tmp3.FilePath FROM vwCtcPRolesHideEntityKey PR " & _
                     "LEFT JOIN (SELECT * FROM (SELECT RoleID, FieldName, FieldData FROM tblCtcRoleData) AS SourceTable " & _
                     "PIVOT (MIN(FieldData) FOR FieldName IN ([ChildNo], [Profession], [Schools], [Nationality], [Passport], [PassportExpiry])) AS PivotTable) tmp " & _
                     "ON PR.RoleID = tmp.RoleID LEFT JOIN tblCtcMembership M ON PR.PersonID = M.PersonID LEFT JOIN (SELECT GR.GroupID, RT.TagName, GroupName, RoleID FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = " & _
                     "GR.TagName INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE GroupType = " & "'Congregation'" & ") " & _
                     "tmp2 ON tmp2.RoleID = PR.RoleID LEFT JOIN (SELECT UF.*,NF.InfoID FROM tblKBNuggetFiles NF LEFT JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID AND UF.FileName = 'Photo.jpg') " & _
                     "tmp3 ON tmp3.InfoID = PR.InfoID AND tmp3.Filename = 'Photo.jpg' WHERE PR.PersonID = " & PersonID & _
                     " AND LEN(ISNULL(Organisation, '')) = 0;"
            End If

        Else
            If modData.NZStr(modJSON.GetProperty(Data, "GrpType", True), "").Length > 0 Then
                GrpType = modData.NZStr(modJSON.GetProperty(Data, "GrpType", True), "")
                strSQL = "SELECT PR.*, tmp.*, M.MaStat, GroupID, TagName, tmp3.FileID, tmp3.FilePath FROM vwCtcPRoles PR " & _
                         "LEFT JOIN (SELECT * FROM (SELECT RoleID, FieldName, FieldData FROM tblCtcRoleData) AS SourceTable " & _
                         "PIVOT (MIN(FieldData) FOR FieldName IN ([ChildNo], [Profession], [Schools], [Nationality], [Passport], [PassportExpiry])) AS PivotTable) tmp " & _
                         "ON PR.RoleID = tmp.RoleID LEFT JOIN tblCtcMembership M ON PR.PersonID = M.PersonID LEFT JOIN (SELECT GR.GroupID, RT.TagName, GroupName, RoleID FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = " & _
                         "GR.TagName INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE GroupType = " & _
                         modData.SQLQuotes(modData.NZStr(GrpType, ""), modData.DBType.DBStringN) & ") " & _
                         "tmp2 ON tmp2.RoleID = PR.RoleID LEFT JOIN (SELECT UF.*,NF.InfoID FROM tblKBNuggetFiles NF LEFT JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID AND UF.FileName = 'Photo.jpg') " & _
                         "tmp3 ON tmp3.InfoID = PR.InfoID AND tmp3.Filename = 'Photo.jpg' WHERE PR.PersonID = " & PersonID & _
                         " AND LEN(ISNULL(Organisation, '')) = 0;"
            Else
                strSQL = "SELECT PR.*, tmp.*, M.MaStat, GroupID, TagName, tmp3.FileID, tmp3.FilePath FROM vwCtcPRoles PR " & _
                     "LEFT JOIN (SELECT * FROM (SELECT RoleID, FieldName, FieldData FROM tblCtcRoleData) AS SourceTable " & _
                     "PIVOT (MIN(FieldData) FOR FieldName IN ([ChildNo], [Profession], [Schools], [Nationality], [Passport], [PassportExpiry])) AS PivotTable) tmp " & _
                     "ON PR.RoleID = tmp.RoleID LEFT JOIN tblCtcMembership M ON PR.PersonID = M.PersonID LEFT JOIN (SELECT GR.GroupID, RT.TagName, GroupName, RoleID FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = " & _
                     "GR.TagName INNER JOIN tblCtcGroups G ON GR.GroupID = G.GroupID WHERE GroupType = " & "'Congregation'" & ") " & _
                     "tmp2 ON tmp2.RoleID = PR.RoleID LEFT JOIN (SELECT UF.*,NF.InfoID FROM tblKBNuggetFiles NF LEFT JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID AND UF.FileName = 'Photo.jpg') " & _
                     "tmp3 ON tmp3.InfoID = PR.InfoID AND tmp3.Filename = 'Photo.jpg' WHERE PR.PersonID = " & PersonID & _
                     " AND LEN(ISNULL(Organisation, '')) = 0;"
            End If
        End If

        ' The whole profile query is logged before it runs.
        modSupport.ModuleLog("the query for getting profile is: " & strSQL)
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: GetRelationSetup
    Private Sub GetRelationSetup(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
        End If
        ' The IF chooses between the filtered and the full list inside one batch, so a single
        ' result set comes back either way.
        strSQL = "IF LEN(ISNULL((SELECT DISTINCT(Sex) FROM vwCtcProles WHERE PersonID = " & PersonID & "), '')) > 0 BEGIN " & _
                 "SELECT RelLookUpID, RelationshipAB FROM tblCtcRelationSetup WHERE RelSexA = (SELECT DISTINCT(Sex) FROM vwCtcProles WHERE PersonID = " & PersonID & " AND (LEN(ISNULL(Organisation, '')) = 0)) ORDER BY RelLookupID; " & _
                 "END ELSE BEGIN " & _
                 "SELECT RelLookUpID, RelationshipAB FROM tblCtcRelationSetup ORDER BY RelLookupID; " & _
                 "END;"
        ModuleLog("strSQL:" & strSQL)
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: GetFamilyRelationship
    Private Sub GetFamilyRelationship(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
        End If
        Dim RoleID As Integer = modData.NZInt(modData.ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE PersonID = " & PersonID & " AND LEN(ISNULL(Organisation, '')) = 0;"), 0)
        ' LinkID is the key DeleteRelation takes to remove one of these rows.
        strSQL = "SELECT PR1.DisplayName AS RoleA, PR2.DisplayName AS RoleB, LinkID, RelKeyAB " & _
                 "FROM tblCtcRelationships R " & _
                 "INNER JOIN vwCtcPRoles PR1 ON R.RoleID_A = PR1.RoleID " & _
                 "INNER JOIN vwCtcPRoles PR2 ON R.RoleID_B = PR2.RoleID " & _
                  "WHERE RoleID_B IN (" & RoleID & "); "
        modData.ExecSQLDR(strSQL, dt)

        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: GetRoles
    Private Sub GetRoles(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        ' Same as GetRoles2, except rows whose GroupRoleBitMask is 4 or more are left out. A
        ' missing GroupID becomes 0.
        strSQL = "SELECT TagName, RoleName FROM tblCtcGroupRoles WHERE GroupID = " & modData.NZInt(Data.GroupID, 0) & " AND GroupRoleBitMask < 4"
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: GetRoles2 - Returns all Role values for the specified group
    Private Sub GetRoles2(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        ' Returns every role of the group, without the bit-mask filter.
        strSQL = "SELECT TagName, RoleName FROM tblCtcGroupRoles WHERE GroupID = " & modData.NZInt(Data.GroupID, 0)
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: GetMaStats
    Private Sub GetMaStats()
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        ' Marital statuses come back in DispOrder, the order the lookup table defines.
        strSQL = "SELECT Description FROM tblCtcLookup WHERE LookupCat = 'MaritalStatus' ORDER BY DispOrder;"
        modData.ExecSQLDR(strSQL, dt)
        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: SaveAttachment
    Private Sub SaveAttachment(ByVal context As HttpContext)
        ' Each posted file goes into the info nugget of the person (PID in the data, else the current person)
        ' under its own file name; a person without a nugget gets a new one, linked to the personal role.
        Dim Data As Object = Nothing
        ' Preprocessing runs again so this method has its own Data from the request.
        If modJSON.PreprocessWebPart(context, Data, True, False, False) = False Then
            Exit Sub
        End If
        Dim PersonID As Integer
        If modJSON.HasProperty(Data, "PID") Then
            PersonID = modData.NZInt(Data.PID, 0)
            If Not HasPersonPermission(PersonID, iContact.Permission.Edit) Then Exit Sub
        Else
            PersonID = iContact.iContact.GetCurrentPersonID()
        End If

        Dim PostedFiles As New List(Of HttpPostedFile)
        ' Entries that are empty, have zero length or have no file name are skipped. Only real
        ' uploads count.
        For iCnt As Integer = 0 To context.Request.Files.Count - 1
            Dim PostedFile As HttpPostedFile = context.Request.Files(iCnt)
            If PostedFile IsNot Nothing AndAlso PostedFile.ContentLength > 0 AndAlso Len(PostedFile.FileName) > 0 Then
                PostedFiles.Add(PostedFile)
            End If
        Next
        ' The file check comes before the person check. A request with neither gets "No file was
        ' uploaded."
        If PostedFiles.Count = 0 Then
            SendJSON(ResultCodes.BadInput, "No file was uploaded.")
            Exit Sub
        End If
        If PersonID <= 0 Then
            SendJSON(ResultCodes.BadInput, "No person given.")
            Exit Sub
        End If

        Dim strErrMsg As String = ""
        ' The person's existing info nugget is used when there is one. A value of 0 or less leads
        ' to creating a nugget.
        Dim InfoID As Integer = modData.NZInt(iContact.iContact.GetPersonInfoID(PersonID), 0)
        If InfoID <= 0 Then
            ' The new nugget must hang off the personal role, so a person without one is refused
            ' before anything is created.
            Dim RoleID As Integer = modData.NZInt(iContact.iContact.GetPersonalRoleID(PersonID, strErrMsg), 0)
            If RoleID <= 0 Then
                SendJSON(ResultCodes.BadInput, "The person has no personal record to attach files to. " & strErrMsg)
                Exit Sub
            End If
            InfoID = iKnowledgeBase.KBAPI.CreateInfoNugget("Person " & PersonID)
            ' This call stores the new InfoID on the role and leaves every other contact field as
            ' Nothing. A result of 0 or less means the link failed.
            If iContact.iContact.UpdatePersonRoleContact2(RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, InfoID, strErrMsg) <= 0 Then
                SendJSON(ResultCodes.SQLGeneralError, "Error linking the attachment to the person. " & strErrMsg)
                Exit Sub
            End If
        End If

        ' RetData: the new FileID (several files: their FileIDs, comma-separated, in the order posted).
        Dim FileIDs As New List(Of String)
        For Each PostedFile As HttpPostedFile In PostedFiles
            ' Each file is stored in the nugget, and its FileID is kept in posting order. Example:
            ' three files saved as 101, 102 and 103 give RetData "101,102,103".
            FileIDs.Add(CStr(iKnowledgeBase.KBAPI.SavePostedFileToNugget(InfoID, PostedFile)))
        Next
        ModuleLog("SaveAttachment: PersonID " & PersonID & ", InfoID " & InfoID & ", FileID " & String.Join(",", FileIDs), SeverityLvl.InfoOnly)
        SendJSON(ResultCodes.Success, "", String.Join(",", FileIDs))
    End Sub
    ' ======================================================================
    '   Class: GetJSONStr()
    Private Function GetJSONStr(ByVal RetVal As Integer, ByVal RetMsg As String, ByVal RetData As String) As String
        Dim writer As New JsonFx.Json.JsonWriter()
        Dim o As New JSONResult With {.RetVal = RetVal, .RetMsg = RetMsg, .RetData = RetData}
        Return "{""d"":" & writer.Write(o) & "}"
    End Function
    ''' <summary>
    ''' The three public fields are the members that JsonWriter writes out.
    ''' </summary>
    Private Class JSONResult
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As String
    End Class
    ' ======================================================================
    ' Class: UserAutoComplete
    Private Sub UserAutoComplete(ByVal Data As Object)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        ' SearchTxt is wrapped in % on both sides. An empty SearchTxt gives "%%", which matches
        ' every non-null name.
        strSQL = "SELECT TOP " & modData.NZInt(Data.NoOfRows, 0) & " RoleID, DisplayName, Email1 " & _
                 "FROM vwCtcPRoles WHERE (DisplayName LIKE " & modData.SQLQuotes("%" & Data.SearchTxt & "%", modData.DBType.DBStringN) & _
                 " OR FirstName LIKE " & modData.SQLQuotes("%" & Data.SearchTxt & "%", modData.DBType.DBStringN) & _
                 " OR MiddleName LIKE " & modData.SQLQuotes("%" & Data.SearchTxt & "%", modData.DBType.DBStringN) & _
                 " OR LastName LIKE " & modData.SQLQuotes("%" & Data.SearchTxt & "%", modData.DBType.DBStringN) & _
                 " OR OtherName LIKE " & modData.SQLQuotes("%" & Data.SearchTxt & "%", modData.DBType.DBStringN) & _
                 ") AND LEN(ISNULL(Organisation,'')) = 0"
        modSupport.ModuleLog("strSQL for AutoComplete: " & strSQL, SeverityLvl.DebugInfo)
        modData.ExecSQLDR(strSQL, dt)

        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        retVal.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, , retVal)
    End Sub
    ' ======================================================================
    ' Class: SaveRelation
    Private Sub SaveRelation(ByVal Data As Object, RAW_JSON As String)
        Dim strSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim RoleB As String = modData.NZStr(Data.RoleID, "")
        Dim PersonID As Integer = iContact.GetCurrentPersonID()
        If modJSON.HasProperty(Data, "PID") Then                       ' Special Case to set the current persons details
            PersonID = modData.NZInt(Data.PID, 0)
            If Not HasPersonPermission(PersonID, iContact.Permission.Edit) Then Exit Sub
        End If
        ' The ID is taken from between the last "(" and the last ")". Example: "Person Name (57)"
        ' gives start 12 and last 15, so iLen is 2 and the text is "57". Without parentheses,
        ' start and last are -1, iLen is 0 and the ID becomes 0.
        Dim start As Integer = RoleB.LastIndexOf("(")
        Dim last As Integer = RoleB.LastIndexOf(")")
        Dim iLen As Integer = Math.Max(last - (start + 1), 0)
        Dim rolebid As Integer = 0
        Dim RolebIDStr As String = RoleB.Substring(start + 1, iLen)
        rolebid = modData.NZInt(RolebIDStr, 0)
        ModuleLog(rolebid, SeverityLvl.DebugInfo)
        Dim strErrMsg As String = String.Empty
        ' An ID of 0 or less means no person was picked.
        If rolebid <= 0 Then
            strErrMsg = strErrMsg & "Person Required"
            SendJSON(ResultCodes.SQLGeneralError, strErrMsg)
            Exit Sub
        End If
        If String.IsNullOrEmpty(modData.NZStr(Data.RelationID, "")) Then
            strErrMsg = strErrMsg & "Relation Required"
            SendJSON(ResultCodes.BadInput, strErrMsg)
            Exit Sub
        End If
        ' Role A is the person's lowest-numbered role with an empty Organisation, read from
        ' tblCtcRoles.
        strSQL = "SELECT TOP 1 RoleID FROM tblCtcRoles WHERE PersonID = " & PersonID & " AND LEN(ISNULL(Organisation,'')) = 0 ORDER BY RoleID"
        Dim roleaid As Integer = modData.NZInt(modData.ExecSQLScalar(strSQL), 0)
        ' Links are counted in both directions between the two roles. The request is refused only
        ' when two or more already exist.
        strSQL = "SELECT  Count(*) FROM tblCtcRelationships " & _
                 "WHERE (RoleID_A=" & modData.SQLQuotes(rolebid, modData.DBType.DBStringN) & " AND RoleID_B=" & modData.SQLQuotes(roleaid, modData.DBType.DBStringN) & ") " & _
                 "OR (RoleID_B=" & modData.SQLQuotes(rolebid, modData.DBType.DBStringN) & " AND RoleID_A=" & modData.SQLQuotes(roleaid, modData.DBType.DBStringN) & ")"
        Dim ExistingRelations As Integer = CInt(modData.ExecSQLScalar(strSQL))
        If ExistingRelations > 1 Then
            strErrMsg = strErrMsg & "Relationship Exist"
            SendJSON(ResultCodes.RelationshipTblError_Exist, strErrMsg)
            Exit Sub
        End If
        ' A link from a role to itself is refused. This check runs after the existing-link count.
        If roleaid = rolebid Then
            strErrMsg = strErrMsg & "You cannot create relationship to your self"
            SendJSON(ResultCodes.RelationshipTblError_Self, strErrMsg)
            Exit Sub
        End If
        ModuleLog("Relation for RoleID: " & roleaid & ": " & RAW_JSON, SeverityLvl.InfoOnly)
        ' RelationshipAdd returns the new LinkID. A value of 0 or less is a failure, and strErrMsg
        ' then carries the reason.
        Dim intLinkID As Integer = modData.NZInt(iContact.RelationshipAdd(roleaid, rolebid, modData.NZStr(Data.RelationID, ""), Nothing, Nothing, strErrMsg), 0)
        If intLinkID <= 0 Then
            SendJSON(ResultCodes.RelationshipTblError, strErrMsg)
        Else
            SendJSON(ResultCodes.Success)
        End If
    End Sub
    ' ======================================================================
    ' Class: DeleteRelation
    Private Sub DeleteRelation(ByVal Data As Object)
        Dim strSQL As String = String.Empty

        ' Only a relation of a person the login may see: its own, or any for a security admin.
        strSQL = "DELETE FROM tblCtcRelationships " & _
                    "WHERE LinkID=" & modData.SQLQuotes(Data.LinkID, modData.DBType.DBStringN) & _
                    " AND EXISTS (SELECT 1 FROM tblCtcRelationships R INNER JOIN tblCtcRoles RL ON RL.RoleID = R.RoleID_B " & _
                    "WHERE R.LinkID = tblCtcRelationships.LinkID AND [dbo].[fnCtc_IsSelfOrSecurityAdmin](" & IGWebAppSecure.Main.GetCurrentLoginID() & ", RL.PersonID) = 1)"
        ' Zero rows covers both an unknown LinkID and a link the login may not touch. Both get the
        ' same error message.
        Dim RowsAffected As Integer = modData.NZInt(modData.ExecSQLNonQuery(strSQL), 0)
        If RowsAffected = 0 Then
            SendJSON(ResultCodes.SQLGeneralError, "Error in deleting records into tblCtcRelationships.")
        Else
            SendJSON(ResultCodes.Success)
        End If
    End Sub
    ' ======================================================================
    ' Class: GetAddressFromPostalCode
    Private Sub GetAddressFromPostalCode(ByVal Data As Object)
        ' The four parts start empty, and the lookup call below fills them in.
        Dim AddrP1, AddrP2, AddrP3, AddrP4 As String

        AddrP1 = String.Empty
        AddrP2 = String.Empty
        AddrP3 = String.Empty
        AddrP4 = String.Empty

        Dim Country As String = modData.NZStr(Data.Country, "")
        Dim PostalCode As String = modData.NZStr(Data.PostalCode, "")

        Dim retVal As Object = New System.Dynamic.ExpandoObject()
        Dim strErr As String = ""
        ' The lookup writes the address parts back into the four variables. strErr receives its
        ' message, which this method does not send back.
        iContact.GetAddressFromCountryPostalCode(Country, _
                                        PostalCode, _
                                        AddrP1, AddrP2, _
                                        AddrP3, AddrP4, _
                                        strErr)

        ' The found address is logged at ErrorNotify level.
        ModuleLog("Address information are: " & AddrP1 & ", " & AddrP2 & ", " & AddrP3 & ", " & AddrP4, SeverityLvl.ErrorNotify)
        retVal.AddrP1 = modData.NZStr(AddrP1, "")
        retVal.AddrP2 = modData.NZStr(AddrP2, "")
        retVal.AddrP3 = modData.NZStr(AddrP3, "")
        retVal.AddrP4 = modData.NZStr(AddrP4, "")
        ' The four parts are serialised with GetJSONStr_Raw and sent as RetData, not as a Tbl
        ' member.
        SendJSON(ResultCodes.Success, , GetJSONStr_Raw(retVal))
    End Sub
End Class
