-- Stand-in for the host application's SQL Server database schema: the tables, views, functions and
-- procedures that the SQL in src/ and stubs/ names, with just the columns that SQL reads or writes.
-- T-SQL, batches separated by GO lines; stubs/SqlServer runs it on SQLite (mono SqlServer.exe <db> schema.sql seed.sql).
--
-- Conventions the code relies on:
--   * A login (tblSecLogins) belongs to the person whose tblCtcPersons.LoginID holds it.
--   * A person's personal role is the tblCtcRoles row with no Organisation (NULL or ''); other roles are
--     organisation roles. Addresses, phones, e-mails and the InfoID (the person's knowledge-base nugget,
--     which holds the photo) live on the role.
--   * A security admin is a login in the tblSecGroups group named 'Security Admin' (through tblSecGroupPersons).
--   * Groups: a group role (tblCtcGroupRoles) ties a tag name to a group, a role name and a bit mask; a person
--     is in a group through a role tag (tblCtcRoleTags: RoleID + TagName). GroupRoleBitMask bits:
--     1 and 2 = member roles (those a person may pick, JSON GetRoles), 4 = leader, 8 = assistant leader.
--     Tag names read GroupType\GroupName(RoleName), e.g. 'Cell\Cell Alpha(Leader)'; a group's plain member tag may
--     omit the role, e.g. 'Ministry\Worship' or 'Congregation\Main Congregation'.
--   * tblCtcGroupsLayout: parent/child links between groups (Matrix = 1: the reporting line used to find a
--     group's leaders' leaders); tblCtcGroupHierarchy: one row per child group with its direct parent and
--     ChildLabel, the path of group names from the top, e.g. 'SELDETIA/SDC Office/Essential Cell/English District/Zone A'.
--   * Relations: both directions of one relation are two tblCtcRelationships rows sharing one LinkID (the
--     RelationshipID of the A-to-B row); RelKeyAB says what RoleID_A is of RoleID_B ('Father' of ...).
--     tblCtcRelationSetUp lists each relation 'A/B' (RelationshipAB, e.g. 'Father/Son'), per sex of A (RelSexA),
--     with ReverseRelLookUpID naming the setup row of the other direction ('Son/Father').
--   * Knowledge base: a nugget (tblKBInfoNuggets.InfoID) holds files through tblKBNuggetFiles; tblKBUploadFiles has
--     the file's name (a photo is 'Photo.<ext>') and FilePath, relative to the KBUploadPath folder.

-- ===================================================================== Security
CREATE TABLE tblSecLogins (
    LoginID INT IDENTITY(1,1) PRIMARY KEY,
    UserName NVARCHAR(100) NOT NULL,
    DispName NVARCHAR(200) NULL,
    Pwd NVARCHAR(200) NULL,
    LoginType NVARCHAR(10) NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblSecGroups (
    SecGroupID INT IDENTITY(1,1) PRIMARY KEY,
    SecGroupName NVARCHAR(100) NOT NULL,
    Description NVARCHAR(500) NULL
)
GO
CREATE TABLE tblSecGroupPersons (
    SecGroupPersonID INT IDENTITY(1,1) PRIMARY KEY,
    SecGroupID INT NOT NULL,
    LoginID INT NOT NULL
)
GO

-- ===================================================================== Contacts: persons and roles
CREATE TABLE tblCtcPersons (
    PersonID INT IDENTITY(1,1) PRIMARY KEY,
    EntityType NVARCHAR(1) NULL DEFAULT 'I',
    Title NVARCHAR(20) NULL,
    FirstName NVARCHAR(100) NULL,
    MiddleName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    OtherName NVARCHAR(100) NULL,
    Suffix NVARCHAR(20) NULL,
    DisplayName NVARCHAR(200) NULL,
    EntityKey NVARCHAR(50) NULL,
    EntityKeyType NVARCHAR(20) NULL,
    Sex NVARCHAR(1) NULL,
    BirthdayDD NVARCHAR(2) NULL,
    BirthdayMM NVARCHAR(2) NULL,
    BirthdayYY NVARCHAR(4) NULL,
    EstBirthdayYY NVARCHAR(4) NULL,
    PersonRemarks NVARCHAR(1000) NULL,
    LoginID INT NULL,
    CreatedBy INT NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE(),
    ModifiedBy INT NULL,
    ModifiedDate DATETIME NULL
)
GO
CREATE TABLE tblCtcRoles (
    RoleID INT IDENTITY(1,1) PRIMARY KEY,
    PersonID INT NOT NULL,
    Organisation NVARCHAR(200) NULL,
    Designation NVARCHAR(100) NULL,
    Department NVARCHAR(100) NULL,
    Address NVARCHAR(1000) NULL,
    AddrP1 NVARCHAR(200) NULL,
    AddrP2 NVARCHAR(200) NULL,
    AddrP3 NVARCHAR(200) NULL,
    AddrP4 NVARCHAR(200) NULL,
    AddrP5 NVARCHAR(200) NULL,
    City NVARCHAR(100) NULL,
    State NVARCHAR(100) NULL,
    Country NVARCHAR(100) NULL,
    PostalCode NVARCHAR(20) NULL,
    Tel1 NVARCHAR(50) NULL,
    Tel2 NVARCHAR(50) NULL,
    Fax NVARCHAR(50) NULL,
    Mobile NVARCHAR(50) NULL,
    Email1 NVARCHAR(200) NULL,
    Email2 NVARCHAR(200) NULL,
    Website1 NVARCHAR(200) NULL,
    Website2 NVARCHAR(200) NULL,
    InfoID INT NULL,
    CreatedBy INT NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE(),
    ModifiedBy INT NULL,
    ModifiedDate DATETIME NULL
)
GO
-- Free-form data of a role, one row per field (Occupation, Marital Status, Congregation, Nationality, Skills, ...).
CREATE TABLE tblCtcRoleData (
    RoleDataID INT IDENTITY(1,1) PRIMARY KEY,
    RoleID INT NOT NULL,
    FieldName NVARCHAR(100) NOT NULL,
    FieldData NVARCHAR(4000) NULL,
    CreatedBy INT NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE(),
    ModifiedBy INT NULL,
    ModifiedDate DATETIME NULL
)
GO
-- One row per person (PersonID is the key); its column names are the IDs of the inputs of Membership.aspx
-- and MyProfile_HOPE.aspx (PG_GetSelectDataTable / PG_GetUpsertPartSQL bind by name) and JSON UpdateProfile's fields.
CREATE TABLE tblCtcMembership (
    PersonID INT NOT NULL PRIMARY KEY,
    MemberType NVARCHAR(50) NULL,
    MemberNo NVARCHAR(50) NULL,
    Status NVARCHAR(50) NULL,
    EffFrom DATE NULL,
    EffTo DATE NULL,
    MaStat NVARCHAR(50) NULL,
    MarrNo NVARCHAR(50) NULL,
    MarrDate DATE NULL,
    MarrBy NVARCHAR(100) NULL,
    ROMDate DATE NULL,
    ServiceDate DATE NULL,
    SalDate DATE NULL,
    DecDate DATE NULL,
    DedicationDate DATE NULL,
    HolySpiritDate DATE NULL,
    BapHS DATE NULL,
    BapNo NVARCHAR(50) NULL,
    BapDate DATE NULL,
    BapBy NVARCHAR(100) NULL,
    BapAs NVARCHAR(100) NULL,
    BapCName NVARCHAR(200) NULL,
    BapMode NVARCHAR(50) NULL,
    ConDate DATE NULL,
    ConBy NVARCHAR(100) NULL,
    ConVenue NVARCHAR(200) NULL,
    CerNo NVARCHAR(50) NULL,
    RestDate DATE NULL,
    EntryDate DATE NULL,
    EntryType NVARCHAR(50) NULL,
    TransInDate DATE NULL,
    TrfFrom NVARCHAR(200) NULL,
    TransOutDate DATE NULL,
    TrfTo NVARCHAR(200) NULL,
    ExitBy NVARCHAR(100) NULL,
    WithdrawalDate DATE NULL,
    RemovedDate DATE NULL,
    TransferChurch NVARCHAR(200) NULL,
    Remarks NVARCHAR(1000) NULL,
    MemRemarks NVARCHAR(1000) NULL
)
GO
CREATE TABLE tblCtcLookup (
    LookupID INT IDENTITY(1,1) PRIMARY KEY,
    LookupCat NVARCHAR(50) NOT NULL,
    LookupKey NVARCHAR(200) NULL,
    Description NVARCHAR(500) NULL,
    DispOrder INT NULL DEFAULT 0
)
GO
-- Postal code look-up: AddrP1 block/house number, AddrP2 unit (usually empty), AddrP3 street, AddrP4 building.
CREATE TABLE tblCtcAddrLookup (
    AddrLookupID INT IDENTITY(1,1) PRIMARY KEY,
    Country NVARCHAR(100) NOT NULL,
    PostalCode NVARCHAR(20) NOT NULL,
    AddrP1 NVARCHAR(200) NULL,
    AddrP2 NVARCHAR(200) NULL,
    AddrP3 NVARCHAR(200) NULL,
    AddrP4 NVARCHAR(200) NULL
)
GO
CREATE TABLE tblCtcRelationships (
    RelationshipID INT IDENTITY(1,1) PRIMARY KEY,
    LinkID INT NULL,
    RoleID_A INT NOT NULL,
    RoleID_B INT NOT NULL,
    RelLookUpID INT NULL,
    RelKeyAB NVARCHAR(100) NULL,
    CreatedBy INT NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtcRelationSetUp (
    RelLookUpID INT IDENTITY(1,1) PRIMARY KEY,
    RelationshipAB NVARCHAR(100) NOT NULL,
    RelKeyAB NVARCHAR(100) NOT NULL,
    RelSexA NVARCHAR(1) NULL,
    RelSexB NVARCHAR(1) NULL,
    RelationshipLevel INT NULL DEFAULT 0,
    ReverseRelLookUpID INT NULL
)
GO

-- ===================================================================== Contacts: groups and tags
CREATE TABLE tblCtcGroups (
    GroupID INT IDENTITY(1,1) PRIMARY KEY,
    GroupName NVARCHAR(200) NOT NULL,
    GroupDescription NVARCHAR(1000) NULL,
    GroupType NVARCHAR(100) NULL,
    GroupCode NVARCHAR(50) NULL,
    DispOrder INT NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcGroupTypeTemplate (
    GroupType NVARCHAR(100) NOT NULL PRIMARY KEY,
    DispOrder INT NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcGroupRoles (
    GroupRoleID INT IDENTITY(1,1) PRIMARY KEY,
    GroupID INT NOT NULL,
    TagName NVARCHAR(200) NOT NULL,
    RoleName NVARCHAR(100) NULL,
    GroupRoleBitMask INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcGroupsLayout (
    LayoutID INT IDENTITY(1,1) PRIMARY KEY,
    ParentGroupID INT NOT NULL,
    ChildGroupID INT NOT NULL,
    Matrix BIT NOT NULL DEFAULT 1
)
GO
CREATE TABLE tblCtcGroupHierarchy (
    HierarchyID INT IDENTITY(1,1) PRIMARY KEY,
    ParentGroupID INT NULL,
    ChildGroupID INT NOT NULL,
    ChildLabel NVARCHAR(1000) NULL
)
GO
-- Every tag name a role may carry (role tags are listed through it), with its display order.
CREATE TABLE tblCtcTagNames (
    TagName NVARCHAR(200) NOT NULL PRIMARY KEY,
    DispOrder INT NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcRoleTags (
    RoleTagID INT IDENTITY(1,1) PRIMARY KEY,
    RoleID INT NOT NULL,
    TagName NVARCHAR(200) NOT NULL,
    CreatedBy INT NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE(),
    ModifiedDate DATETIME NULL DEFAULT GETDATE()
)
GO

-- ===================================================================== Knowledge base
CREATE TABLE tblKBInfoNuggets (
    InfoID INT IDENTITY(1,1) PRIMARY KEY,
    Title NVARCHAR(200) NULL,
    CreatedBy INT NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblKBUploadFiles (
    FileID INT IDENTITY(1,1) PRIMARY KEY,
    FileName NVARCHAR(260) NOT NULL,
    FilePath NVARCHAR(1000) NULL,
    ContentType NVARCHAR(100) NULL,
    FileSize INT NULL,
    CreatedBy INT NULL,
    CreatedDate DATETIME NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblKBNuggetFiles (
    NuggetFileID INT IDENTITY(1,1) PRIMARY KEY,
    InfoID INT NOT NULL,
    FileID INT NOT NULL
)
GO

-- ===================================================================== Facilities
-- Target / AdminTarget hold the security group names allowed to book / administer, each in braces: '{Staff}{Ushers}'.
CREATE TABLE tblFAFacilities (
    FacilityID INT IDENTITY(1,1) PRIMARY KEY,
    FacilityName NVARCHAR(200) NOT NULL,
    Target NVARCHAR(1000) NULL,
    AdminTarget NVARCHAR(1000) NULL
)
GO

-- ===================================================================== Views
-- Persons joined with each of their roles (personal and organisation roles alike).
CREATE VIEW vwCtcPRoles AS
SELECT P.PersonID, P.EntityType, P.Title, P.FirstName, P.MiddleName, P.LastName, P.OtherName, P.Suffix, P.DisplayName,
       P.EntityKey, P.EntityKeyType, P.Sex, P.BirthdayDD, P.BirthdayMM, P.BirthdayYY, P.LoginID,
       R.RoleID, R.Organisation, R.Designation, R.Department, R.Address, R.AddrP1, R.AddrP2, R.AddrP3, R.AddrP4, R.AddrP5,
       R.City, R.State, R.Country, R.PostalCode, R.Tel1, R.Tel2, R.Fax, R.Mobile, R.Email1, R.Email2,
       R.Website1, R.Website2, R.InfoID
FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID
GO
-- vwCtcPRoles with the EntityKey (NRIC) hidden: the column is there but always NULL.
CREATE VIEW vwCtcPRolesHideEntityKey AS
SELECT P.PersonID, P.EntityType, P.Title, P.FirstName, P.MiddleName, P.LastName, P.OtherName, P.Suffix, P.DisplayName,
       NULL AS EntityKey, P.EntityKeyType, P.Sex, P.BirthdayDD, P.BirthdayMM, P.BirthdayYY, P.LoginID,
       R.RoleID, R.Organisation, R.Designation, R.Department, R.Address, R.AddrP1, R.AddrP2, R.AddrP3, R.AddrP4, R.AddrP5,
       R.City, R.State, R.Country, R.PostalCode, R.Tel1, R.Tel2, R.Fax, R.Mobile, R.Email1, R.Email2,
       R.Website1, R.Website2, R.InfoID
FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID
GO
-- Each person's age in whole years today, from BirthdayYY (four digits) and, when both are given, BirthdayMM and
-- BirthdayDD (one less while this year's birthday is still to come); NULL without a four-digit birth year.
CREATE VIEW vwCtcPAge AS
SELECT A.PersonID,
       CASE WHEN A.YY IS NULL THEN NULL
            WHEN A.MM IS NOT NULL AND A.DD IS NOT NULL
                 AND A.MM * 100 + A.DD > MONTH(GETDATE()) * 100 + DAY(GETDATE()) THEN YEAR(GETDATE()) - A.YY - 1
            ELSE YEAR(GETDATE()) - A.YY END AS Age
FROM (SELECT PersonID,
             CASE WHEN LEN(BirthdayYY) = 4
                       AND SUBSTRING(BirthdayYY, 1, 1) BETWEEN '0' AND '9' AND SUBSTRING(BirthdayYY, 2, 1) BETWEEN '0' AND '9'
                       AND SUBSTRING(BirthdayYY, 3, 1) BETWEEN '0' AND '9' AND SUBSTRING(BirthdayYY, 4, 1) BETWEEN '0' AND '9'
                  THEN CAST(BirthdayYY AS INT) END AS YY,
             CASE WHEN LEN(BirthdayMM) BETWEEN 1 AND 2
                       AND SUBSTRING(BirthdayMM, 1, 1) BETWEEN '0' AND '9'
                       AND (LEN(BirthdayMM) = 1 OR SUBSTRING(BirthdayMM, 2, 1) BETWEEN '0' AND '9')
                  THEN CAST(BirthdayMM AS INT) END AS MM,
             CASE WHEN LEN(BirthdayDD) BETWEEN 1 AND 2
                       AND SUBSTRING(BirthdayDD, 1, 1) BETWEEN '0' AND '9'
                       AND (LEN(BirthdayDD) = 1 OR SUBSTRING(BirthdayDD, 2, 1) BETWEEN '0' AND '9')
                  THEN CAST(BirthdayDD AS INT) END AS DD
      FROM tblCtcPersons) A
GO
-- Group roles with their group; Label is the tag's display name (shown when the TagNameMask look-up is on):
-- 'GroupName (RoleName)' for a tag naming a role in brackets, else just 'GroupName'.
CREATE VIEW vwCtcGroupRoles AS
SELECT GR.GroupID, G.GroupName, GR.TagName, GR.RoleName, GR.GroupRoleBitMask,
       CASE WHEN CHARINDEX('(', GR.TagName) > 0 THEN G.GroupName + ' (' + ISNULL(GR.RoleName, '') + ')'
            ELSE G.GroupName END AS Label
FROM tblCtcGroupRoles GR INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
GO
-- The consolidated group access of each role: one row per role and group it holds a tag of, the bit mask being
-- all the bits of its group roles in that group (bitwise OR).
CREATE VIEW tblCtcRoleGDA AS
SELECT R.RoleID, R.PersonID, GR.GroupID,
       MAX(GR.GroupRoleBitMask & 1) + MAX(GR.GroupRoleBitMask & 2) + MAX(GR.GroupRoleBitMask & 4)
       + MAX(GR.GroupRoleBitMask & 8) + MAX(GR.GroupRoleBitMask & 16) AS ConsolidatedBitMask
FROM tblCtcRoleTags RT
     INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
     INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
GROUP BY R.RoleID, R.PersonID, GR.GroupID
GO
-- The people who take attendance for a group: those whose role tags hold a leader (4) or assistant leader (8)
-- role in it; DispOrder is the group's.
CREATE VIEW vwAttendanceTakers AS
SELECT DISTINCT R.PersonID, G.GroupID, G.GroupName, G.GroupType, G.DispOrder
FROM tblCtcRoleTags RT
     INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
     INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
     INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
WHERE GR.GroupRoleBitMask & 4 = 4 OR GR.GroupRoleBitMask & 8 = 8
GO
-- The people whose role tags hold a leading role (GroupRoleBitMask bit 4) in a group, of any group type.
CREATE VIEW vwGenesisLeaders AS
SELECT DISTINCT R.PersonID, G.GroupID, G.GroupName, G.GroupType
FROM tblCtcRoleTags RT
     INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
     INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
     INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
WHERE GR.GroupRoleBitMask & 4 = 4
GO
-- The people whose role tags hold a leading role (bit 4) in a group of type 'Cell'.
CREATE VIEW vwGenesisCellLeaders AS
SELECT DISTINCT R.PersonID, G.GroupID, G.GroupName
FROM tblCtcRoleTags RT
     INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
     INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
     INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
WHERE GR.GroupRoleBitMask & 4 = 4 AND G.GroupType = 'Cell'
GO
-- The people whose role tags hold a leading role (bit 4) in a group of type 'Zone'.
CREATE VIEW vwGenesisZoneLeaders AS
SELECT DISTINCT R.PersonID, G.GroupID, G.GroupName
FROM tblCtcRoleTags RT
     INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
     INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
     INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
WHERE GR.GroupRoleBitMask & 4 = 4 AND G.GroupType = 'Zone'
GO

-- ===================================================================== Functions
-- The person's FieldName value in tblCtcRoleData, from their personal role (NULL when none).
CREATE FUNCTION dbo.fnCtc_GetPersonRoleData(@PersonID INT, @FieldName NVARCHAR(100)) RETURNS NVARCHAR(4000) AS
BEGIN
    RETURN (SELECT TOP 1 RD.FieldData
            FROM tblCtcRoleData RD INNER JOIN tblCtcRoles R ON R.RoleID = RD.RoleID
            WHERE R.PersonID = @PersonID AND LEN(ISNULL(R.Organisation, '')) = 0 AND RD.FieldName = @FieldName
            ORDER BY R.RoleID, RD.RoleDataID DESC)
END
GO
-- 1 when the login is the person's own (tblCtcPersons.LoginID) or a security admin (member of the
-- 'Security Admin' security group); 0 otherwise.
CREATE FUNCTION dbo.fnCtc_IsSelfOrSecurityAdmin(@LoginID INT, @PersonID INT) RETURNS BIT AS
BEGIN
    RETURN (SELECT CASE WHEN @LoginID > 0
                          AND (EXISTS (SELECT 1 FROM tblCtcPersons P WHERE P.PersonID = @PersonID AND P.LoginID = @LoginID)
                               OR EXISTS (SELECT 1 FROM tblSecGroupPersons SGP INNER JOIN tblSecGroups SG ON SG.SecGroupID = SGP.SecGroupID
                                          WHERE SGP.LoginID = @LoginID AND SG.SecGroupName = 'Security Admin'))
                        THEN 1 ELSE 0 END)
END
GO
-- Whether the login may use the tag at access level @Access (1 = view, 2 = edit): anyone may view; editing is
-- for a security admin or a person who leads (bit 4) the group the tag belongs to. 1 = yes, 0 = no.
CREATE FUNCTION dbo.fnCtc_CanAccessTagname(@LoginID INT, @TagName NVARCHAR(200), @Access INT) RETURNS BIT AS
BEGIN
    RETURN (SELECT CASE WHEN @Access <= 1 THEN 1
                        WHEN EXISTS (SELECT 1 FROM tblSecGroupPersons SGP INNER JOIN tblSecGroups SG ON SG.SecGroupID = SGP.SecGroupID
                                     WHERE SGP.LoginID = @LoginID AND SG.SecGroupName = 'Security Admin') THEN 1
                        WHEN EXISTS (SELECT 1 FROM tblCtcGroupRoles TGR
                                          INNER JOIN tblCtcGroupRoles LGR ON LGR.GroupID = TGR.GroupID AND LGR.GroupRoleBitMask & 4 = 4
                                          INNER JOIN tblCtcRoleTags LRT ON LRT.TagName = LGR.TagName
                                          INNER JOIN tblCtcRoles LR ON LR.RoleID = LRT.RoleID
                                          INNER JOIN tblCtcPersons LP ON LP.PersonID = LR.PersonID
                                     WHERE TGR.TagName = @TagName AND LP.LoginID = @LoginID) THEN 1
                        ELSE 0 END)
END
GO
-- Singapore NRIC/FIN check: 'X' for an ID shaped as an NRIC/FIN (9 characters, S/T/F/G, 7 characters, a letter)
-- whose digits or check letter are wrong, 'V' for a valid one, 'N' for anything else (empty, passport numbers, ...).
-- Check letter: digits weighted 2,7,6,5,4,3,2, plus 4 for T and G; the sum mod 11 picks from JZIHGFEDCBA (S, T)
-- or XWUTRQPNMLK (F, G).
CREATE FUNCTION dbo.fnCtc_CheckSGID(@ID NVARCHAR(50)) RETURNS NVARCHAR(1) AS
BEGIN
    RETURN (SELECT CASE
                WHEN LEN(N.ID) <> 9 OR N.P NOT IN ('S', 'T', 'F', 'G') THEN 'N'
                WHEN NOT (N.D1 BETWEEN '0' AND '9' AND N.D2 BETWEEN '0' AND '9' AND N.D3 BETWEEN '0' AND '9'
                          AND N.D4 BETWEEN '0' AND '9' AND N.D5 BETWEEN '0' AND '9' AND N.D6 BETWEEN '0' AND '9'
                          AND N.D7 BETWEEN '0' AND '9') THEN 'X'
                WHEN N.C = SUBSTRING(CASE WHEN N.P IN ('S', 'T') THEN 'JZIHGFEDCBA' ELSE 'XWUTRQPNMLK' END,
                                     (2 * CAST(N.D1 AS INT) + 7 * CAST(N.D2 AS INT) + 6 * CAST(N.D3 AS INT) + 5 * CAST(N.D4 AS INT)
                                      + 4 * CAST(N.D5 AS INT) + 3 * CAST(N.D6 AS INT) + 2 * CAST(N.D7 AS INT)
                                      + CASE WHEN N.P IN ('T', 'G') THEN 4 ELSE 0 END) % 11 + 1, 1) THEN 'V'
                ELSE 'X' END
            FROM (SELECT UPPER(ISNULL(@ID, '')) AS ID,
                         SUBSTRING(UPPER(ISNULL(@ID, '')), 1, 1) AS P,
                         SUBSTRING(ISNULL(@ID, ''), 2, 1) AS D1, SUBSTRING(ISNULL(@ID, ''), 3, 1) AS D2,
                         SUBSTRING(ISNULL(@ID, ''), 4, 1) AS D3, SUBSTRING(ISNULL(@ID, ''), 5, 1) AS D4,
                         SUBSTRING(ISNULL(@ID, ''), 6, 1) AS D5, SUBSTRING(ISNULL(@ID, ''), 7, 1) AS D6,
                         SUBSTRING(ISNULL(@ID, ''), 8, 1) AS D7,
                         SUBSTRING(UPPER(ISNULL(@ID, '')), 9, 1) AS C) N)
END
GO
-- 1 when the tblCtcLookup category 'isAttendanceVisible' lists the role name (LookupKey) for the group type
-- (Description), so that role's attendance form link shows; 0 otherwise.
CREATE FUNCTION dbo.fnAtt_AttendanceFormVisible(@RoleName NVARCHAR(100), @GroupType NVARCHAR(100)) RETURNS BIT AS
BEGIN
    RETURN (SELECT CASE WHEN EXISTS (SELECT 1 FROM tblCtcLookup
                                     WHERE LookupCat = 'isAttendanceVisible' AND LookupKey = @RoleName AND Description = @GroupType)
                        THEN 1 ELSE 0 END)
END
GO
-- The password as stored for a login (tblSecLogins.Pwd). The stand-in keeps it as given: sign-in here is the
-- LoginID cookie, so nothing checks it.
CREATE FUNCTION dbo.fnSec_GetUserPwd(@UserName NVARCHAR(100), @Pwd NVARCHAR(200)) RETURNS NVARCHAR(200) AS
BEGIN
    RETURN (@Pwd)
END
GO
-- The groups a person belongs to through the tags of any of their roles, with the role they hold there,
-- for group types in tblCtcGroupTypeTemplate.
CREATE FUNCTION dbo.tfCtc_GetMyProfileGroups(@PersonID INT) RETURNS TABLE AS
RETURN (SELECT R.RoleID, GR.RoleName, GR.GroupRoleBitMask, G.GroupID, G.GroupName, G.GroupType, G.GroupCode
        FROM tblCtcRoleTags RT
             INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
             INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
             INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
             INNER JOIN tblCtcGroupTypeTemplate T ON T.GroupType = G.GroupType
        WHERE R.PersonID = @PersonID)
GO

-- ===================================================================== Procedures
-- Sets the role's FieldName to FieldData in tblCtcRoleData: updates the row that is there, else adds one.
CREATE PROCEDURE dbo.spCtc_AddRoleData @RoleID INT, @FieldName NVARCHAR(100), @FieldData NVARCHAR(4000) AS
BEGIN
    UPDATE tblCtcRoleData SET FieldData = @FieldData, ModifiedDate = GETDATE()
    WHERE RoleID = @RoleID AND FieldName = @FieldName;
    IF @@ROWCOUNT = 0
    BEGIN
        INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedDate) VALUES (@RoleID, @FieldName, @FieldData, GETDATE());
    END
END
GO
-- Tags the role with the ministry tag (e.g. 'MINISTRY\Worship(Leader)') unless it has it, registering the tag
-- name in tblCtcTagNames when new; CreatedBy is the login of the person whose role @ByRoleID adds it.
CREATE PROCEDURE dbo.spCtc_AddMinistry @RoleID INT, @TagName NVARCHAR(200), @ByRoleID INT = NULL AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tblCtcTagNames WHERE TagName = @TagName)
    BEGIN
        INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES (@TagName, 0);
    END
    IF NOT EXISTS (SELECT 1 FROM tblCtcRoleTags WHERE RoleID = @RoleID AND TagName = @TagName)
    BEGIN
        INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate)
        VALUES (@RoleID, @TagName,
                ISNULL((SELECT TOP 1 P.LoginID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE R.RoleID = @ByRoleID), 0),
                GETDATE());
    END
END
GO
