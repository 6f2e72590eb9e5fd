-- Stand-in for the host application's SQL Server data: a small starting sample for the schema in schema.sql
-- (T-SQL, batches separated by GO lines). Identity columns number themselves from 1, in the order rows are
-- inserted here; the comments give the numbers the rows get.
--
-- Logins / persons (PersonID = LoginID = personal RoleID for these six):
--   1 admin        Alan Admin    Security Admin (sees every person; can edit every tag)
--   2 ps.david     David Lim     leader of district 'English District' (1); Pastoral Staff
--   3 zl.grace     Grace Tan     leader of zone 'Zone A' (2), which lies under English District
--   4 cl.john      John Ng       leader of cell 'Cell Alpha' (3, under Zone A), of 'Life Group East' (5), facilitator of
--                                course 'Foundations 101' (6) and leader of ministry 'Worship' (7); Payment Coordinator,
--                                Finance Report; husband of Mary, father of Peter
--   5 member.mary  Mary Ng       member of Cell Alpha and of the Worship ministry; no leading role
--   6 cl.sarah     Sarah Lee     leader of cell 'Cell Beta' (4, under Zone A); Facility Users (HOPE facility booking)
--   -              Peter Ng      person 7, role 7, no login; member of Cell Alpha
-- John also has an organisation role (RoleID 8, 'Acme Engineering').

-- ===================================================================== Security
INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES ('admin', 'Alan Admin', 'admin', 'A')
INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES ('ps.david', 'David Lim', 'david', 'A')
INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES ('zl.grace', 'Grace Tan', 'grace', 'A')
INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES ('cl.john', 'John Ng', 'john', 'A')
INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES ('member.mary', 'Mary Ng', 'mary', 'A')
INSERT INTO tblSecLogins (UserName, DispName, Pwd, LoginType) VALUES ('cl.sarah', 'Sarah Lee', 'sarah', 'A')
GO
-- SecGroupID 1..5; MyProfile_HOPE and MyProfile_SOLNEZO let SecGroupID 3 set a person's shepherd leader.
INSERT INTO tblSecGroups (SecGroupName, Description) VALUES ('Security Admin', 'May see and edit every person')
INSERT INTO tblSecGroups (SecGroupName, Description) VALUES ('Payment Coordinator', 'Collection panel (PRIBEVAN)')
INSERT INTO tblSecGroups (SecGroupName, Description) VALUES ('Pastoral Staff', 'May set shepherd leaders')
INSERT INTO tblSecGroups (SecGroupName, Description) VALUES ('Finance Report', 'Finance report panel (PRIBEVAN)')
INSERT INTO tblSecGroups (SecGroupName, Description) VALUES ('Facility Users', 'May book facilities')
GO
INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (1, 1)
INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (3, 2)
INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (2, 4)
INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (4, 4)
INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (5, 6)
GO
INSERT INTO tblFAFacilities (FacilityName, Target, AdminTarget) VALUES ('Main Hall', '{Facility Users}{Pastoral Staff}', '{Security Admin}')
INSERT INTO tblFAFacilities (FacilityName, Target, AdminTarget) VALUES ('Meeting Room 1', '{Facility Users}', '{Security Admin}')
GO

-- ===================================================================== Persons and roles
INSERT INTO tblCtcPersons (EntityType, Title, FirstName, LastName, DisplayName, EntityKey, EntityKeyType, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)
VALUES ('I', 'Mr', 'Alan', 'Admin', 'Alan Admin', 'S7012345B', 'NRIC', 'M', '1', '1', '1970', 1, 1)
INSERT INTO tblCtcPersons (EntityType, Title, FirstName, LastName, DisplayName, EntityKey, EntityKeyType, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)
VALUES ('I', 'Ps', 'David', 'Lim', 'David Lim', 'S6523401G', 'NRIC', 'M', '15', '3', '1965', 2, 1)
INSERT INTO tblCtcPersons (EntityType, Title, FirstName, LastName, DisplayName, EntityKey, EntityKeyType, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)
VALUES ('I', 'Ms', 'Grace', 'Tan', 'Grace Tan', 'S7834512H', 'NRIC', 'F', '22', '7', '1978', 3, 1)
INSERT INTO tblCtcPersons (EntityType, Title, FirstName, LastName, OtherName, DisplayName, EntityKey, EntityKeyType, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)
VALUES ('I', 'Mr', 'John', 'Ng', 'Ah Seng', 'John Ng', 'S8012934C', 'NRIC', 'M', '5', '11', '1980', 4, 1)
INSERT INTO tblCtcPersons (EntityType, Title, FirstName, LastName, DisplayName, EntityKey, EntityKeyType, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)
VALUES ('I', 'Mrs', 'Mary', 'Ng', 'Mary Ng', 'S8256103Z', 'NRIC', 'F', '30', '6', '1982', 5, 1)
INSERT INTO tblCtcPersons (EntityType, Title, FirstName, LastName, DisplayName, EntityKey, EntityKeyType, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)
VALUES ('I', 'Ms', 'Sarah', 'Lee', 'Sarah Lee', 'T0123456G', 'NRIC', 'F', '9', '9', '2001', 6, 1)
INSERT INTO tblCtcPersons (EntityType, Title, FirstName, LastName, DisplayName, EntityKey, EntityKeyType, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)
VALUES ('I', 'Mr', 'Peter', 'Ng', 'Peter Ng', 'T1234567J', 'NRIC', 'M', '12', '2', '2012', NULL, 1)
GO
-- Personal roles 1..7 (no Organisation), then John's organisation role 8.
INSERT INTO tblCtcRoles (PersonID, AddrP1, AddrP2, AddrP3, AddrP4, City, Country, PostalCode, Tel1, Mobile, Email1, CreatedBy)
VALUES (1, '1', '#01-01', 'Church Street', 'Church Building', 'Singapore', 'Singapore', '049483', '61110001', '91110001', 'admin@example.org', 1)
INSERT INTO tblCtcRoles (PersonID, AddrP1, AddrP2, AddrP3, AddrP4, City, Country, PostalCode, Tel1, Mobile, Email1, CreatedBy)
VALUES (2, '20', '#05-10', 'Bishan Street 22', 'Bishan Court', 'Singapore', 'Singapore', '570020', '62220002', '92220002', 'david.lim@example.org', 1)
INSERT INTO tblCtcRoles (PersonID, AddrP1, AddrP2, AddrP3, AddrP4, City, Country, PostalCode, Tel1, Mobile, Email1, CreatedBy)
VALUES (3, '88', '#12-03', 'Tampines Avenue 5', '', 'Singapore', 'Singapore', '529088', '63330003', '93330003', 'grace.tan@example.org', 1)
INSERT INTO tblCtcRoles (PersonID, AddrP1, AddrP2, AddrP3, AddrP4, City, Country, PostalCode, Tel1, Tel2, Mobile, Email1, Email2, CreatedBy)
VALUES (4, '123', '#08-15', 'Ang Mo Kio Avenue 3', '', 'Singapore', 'Singapore', '560123', '64440004', '64449999', '94440004', 'john.ng@example.org', 'john.ng@work.example.com', 1)
INSERT INTO tblCtcRoles (PersonID, AddrP1, AddrP2, AddrP3, AddrP4, City, Country, PostalCode, Tel1, Mobile, Email1, CreatedBy)
VALUES (5, '123', '#08-15', 'Ang Mo Kio Avenue 3', '', 'Singapore', 'Singapore', '560123', '64440004', '95550005', 'mary.ng@example.org', 1)
INSERT INTO tblCtcRoles (PersonID, AddrP1, AddrP2, AddrP3, AddrP4, City, Country, PostalCode, Mobile, Email1, CreatedBy)
VALUES (6, '7', '#03-07', 'Jurong West Street 41', '', 'Singapore', 'Singapore', '640007', '96660006', 'sarah.lee@example.org', 1)
INSERT INTO tblCtcRoles (PersonID, AddrP1, AddrP2, AddrP3, AddrP4, City, Country, PostalCode, Tel1, CreatedBy)
VALUES (7, '123', '#08-15', 'Ang Mo Kio Avenue 3', '', 'Singapore', 'Singapore', '560123', '64440004', 1)
INSERT INTO tblCtcRoles (PersonID, Organisation, Designation, Department, Address, City, Country, PostalCode, Tel1, Email1, CreatedBy)
VALUES (4, 'Acme Engineering', 'Senior Engineer', 'Projects', '50 Raffles Place', 'Singapore', 'Singapore', '048623', '65550000', 'john.ng@work.example.com', 1)
GO
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (4, 'Occupation', 'Engineer', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (4, 'Marital Status', 'Married', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (4, 'Congregation', 'Main Congregation', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (4, 'Educational Level', 'Degree', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (4, 'Nationality', 'Singaporean', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (4, 'Profession', 'Engineer', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (4, 'Skills', 'Music', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (5, 'Occupation', 'Teacher', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (5, 'Marital Status', 'Married', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (5, 'Nationality', 'Singaporean', 1)
INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES (7, 'Current School', 'Ang Mo Kio Primary School', 1)
GO
INSERT INTO tblCtcMembership (PersonID, MemberType, MemberNo, Status, EffFrom, MaStat, BapDate, BapNo, SalDate) VALUES (2, 'Member', 'M0002', 'Active', '1990-01-07', 'Married', '1985-04-07', 'B0002', '1984-12-25')
INSERT INTO tblCtcMembership (PersonID, MemberType, MemberNo, Status, EffFrom, MaStat, BapDate, BapNo) VALUES (3, 'Member', 'M0003', 'Active', '2001-06-03', 'Single', '2000-08-13', 'B0003')
INSERT INTO tblCtcMembership (PersonID, MemberType, MemberNo, Status, EffFrom, MaStat, BapDate, BapNo, SalDate, ServiceDate) VALUES (4, 'Member', 'M0004', 'Active', '2015-01-04', 'Married', '2010-04-04', 'B0004', '2009-10-11', '2009-10-04')
INSERT INTO tblCtcMembership (PersonID, MemberType, MemberNo, Status, EffFrom, MaStat) VALUES (5, 'Member', 'M0005', 'Active', '2015-01-04', 'Married')
GO

-- ===================================================================== Groups
INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('District', 1)
INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('Zone', 2)
INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('Cell', 3)
INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('Life Group', 4)
INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('Courses', 5)
INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('Ministry', 6)
INSERT INTO tblCtcGroupTypeTemplate (GroupType, DispOrder) VALUES ('Congregation', 7)
GO
-- GroupID 1..10
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('English District', 'English-speaking district', 'District', 'D-EN', 1)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Zone A', 'Zone A of the English District', 'Zone', 'Z-A', 2)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Cell Alpha', 'Ang Mo Kio cell', 'Cell', 'C-ALPHA', 3)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Cell Beta', 'Jurong cell', 'Cell', 'C-BETA', 4)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Life Group East', 'Life group in the east', 'Life Group', 'LG-EAST', 5)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Foundations 101', 'Foundations class', 'Courses', 'CRS-101', 6)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Worship', 'Worship ministry', 'Ministry', 'MIN-WOR', 7)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Ushering', 'Ushering ministry', 'Ministry', 'MIN-USH', 8)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Main Congregation', 'Main congregation', 'Congregation', 'CON-MAIN', 9)
INSERT INTO tblCtcGroups (GroupName, GroupDescription, GroupType, GroupCode, DispOrder) VALUES ('Chinese Congregation', 'Chinese congregation', 'Congregation', 'CON-CHI', 10)
GO
INSERT INTO tblCtcGroupsLayout (ParentGroupID, ChildGroupID, Matrix) VALUES (1, 2, 1)
INSERT INTO tblCtcGroupsLayout (ParentGroupID, ChildGroupID, Matrix) VALUES (2, 3, 1)
INSERT INTO tblCtcGroupsLayout (ParentGroupID, ChildGroupID, Matrix) VALUES (2, 4, 1)
GO
INSERT INTO tblCtcGroupHierarchy (ParentGroupID, ChildGroupID, ChildLabel) VALUES (1, 2, 'SELDETIA/SDC Office/Essential Cell/English District/Zone A')
INSERT INTO tblCtcGroupHierarchy (ParentGroupID, ChildGroupID, ChildLabel) VALUES (2, 3, 'SELDETIA/SDC Office/Essential Cell/English District/Zone A/Cell Alpha')
INSERT INTO tblCtcGroupHierarchy (ParentGroupID, ChildGroupID, ChildLabel) VALUES (2, 4, 'SELDETIA/SDC Office/Essential Cell/English District/Zone A/Cell Beta')
GO
-- Bits: 1/2 member roles, 4 leader, 8 assistant leader.
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (1, 'District\English District(Leader)', 'Leader', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (1, 'District\English District(Member)', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (2, 'Zone\Zone A(Leader)', 'Leader', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (2, 'Zone\Zone A(Member)', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (3, 'Cell\Cell Alpha(Leader)', 'Leader', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (3, 'Cell\Cell Alpha(Assistant Leader)', 'Assistant Leader', 8)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (3, 'Cell\Cell Alpha(Member)', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (4, 'Cell\Cell Beta(Leader)', 'Leader', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (4, 'Cell\Cell Beta(Member)', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (5, 'Life Group\Life Group East(Leader)', 'Leader', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (5, 'Life Group\Life Group East(Member)', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (6, 'Courses\Foundations 101(Facilitator)', 'Facilitator', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (6, 'Courses\Foundations 101(Student)', 'Student', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (7, 'Ministry\Worship', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (7, 'Ministry\Worship(Leader)', 'Leader', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (8, 'Ministry\Ushering', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (8, 'Ministry\Ushering(Leader)', 'Leader', 4)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (9, 'Congregation\Main Congregation', 'Member', 1)
INSERT INTO tblCtcGroupRoles (GroupID, TagName, RoleName, GroupRoleBitMask) VALUES (10, 'Congregation\Chinese Congregation', 'Member', 1)
GO
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('District\English District(Leader)', 1)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('District\English District(Member)', 2)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Zone\Zone A(Leader)', 3)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Zone\Zone A(Member)', 4)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Cell\Cell Alpha(Leader)', 5)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Cell\Cell Alpha(Assistant Leader)', 6)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Cell\Cell Alpha(Member)', 7)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Cell\Cell Beta(Leader)', 8)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Cell\Cell Beta(Member)', 9)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Life Group\Life Group East(Leader)', 10)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Life Group\Life Group East(Member)', 11)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Courses\Foundations 101(Facilitator)', 12)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Courses\Foundations 101(Student)', 13)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Ministry\Worship', 14)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Ministry\Worship(Leader)', 15)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Ministry\Ushering', 16)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Ministry\Ushering(Leader)', 17)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Congregation\Main Congregation', 18)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Congregation\Chinese Congregation', 19)
INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES ('Admin\Contact Admin', 20)
GO
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (1, 'Admin\Contact Admin', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (2, 'District\English District(Leader)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (2, 'Congregation\Main Congregation', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (3, 'Zone\Zone A(Leader)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (3, 'Congregation\Main Congregation', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (4, 'Cell\Cell Alpha(Leader)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (4, 'Life Group\Life Group East(Leader)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (4, 'Courses\Foundations 101(Facilitator)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (4, 'Ministry\Worship(Leader)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (4, 'Congregation\Main Congregation', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (5, 'Cell\Cell Alpha(Member)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (5, 'Ministry\Worship', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (5, 'Congregation\Main Congregation', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (6, 'Cell\Cell Beta(Leader)', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (6, 'Ministry\Ushering', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (6, 'Congregation\Chinese Congregation', 1)
INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) VALUES (7, 'Cell\Cell Alpha(Member)', 1)
GO

-- ===================================================================== Relations
-- RelLookUpID 1..14; ReverseRelLookUpID names the other direction.
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Husband/Wife', 'Husband', 'M', 'F', 1, 2)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Wife/Husband', 'Wife', 'F', 'M', 1, 1)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Father/Son', 'Father', 'M', 'M', 2, 7)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Father/Daughter', 'Father', 'M', 'F', 2, 8)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Mother/Son', 'Mother', 'F', 'M', 2, 9)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Mother/Daughter', 'Mother', 'F', 'F', 2, 10)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Son/Father', 'Son', 'M', 'M', 3, 3)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Daughter/Father', 'Daughter', 'F', 'M', 3, 4)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Son/Mother', 'Son', 'M', 'F', 3, 5)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Daughter/Mother', 'Daughter', 'F', 'F', 3, 6)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Brother/Brother', 'Brother', 'M', 'M', 4, 11)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Brother/Sister', 'Brother', 'M', 'F', 4, 13)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Sister/Brother', 'Sister', 'F', 'M', 4, 12)
INSERT INTO tblCtcRelationSetUp (RelationshipAB, RelKeyAB, RelSexA, RelSexB, RelationshipLevel, ReverseRelLookUpID) VALUES ('Sister/Sister', 'Sister', 'F', 'F', 4, 14)
GO
-- John (role 4) is Mary's (role 5) husband: LinkID 1 = rows 1 and 2; John is Peter's (role 7) father: LinkID 3 = rows 3 and 4.
INSERT INTO tblCtcRelationships (LinkID, RoleID_A, RoleID_B, RelLookUpID, RelKeyAB, CreatedBy) VALUES (1, 4, 5, 1, 'Husband', 1)
INSERT INTO tblCtcRelationships (LinkID, RoleID_A, RoleID_B, RelLookUpID, RelKeyAB, CreatedBy) VALUES (1, 5, 4, 2, 'Wife', 1)
INSERT INTO tblCtcRelationships (LinkID, RoleID_A, RoleID_B, RelLookUpID, RelKeyAB, CreatedBy) VALUES (3, 4, 7, 3, 'Father', 1)
INSERT INTO tblCtcRelationships (LinkID, RoleID_A, RoleID_B, RelLookUpID, RelKeyAB, CreatedBy) VALUES (3, 7, 4, 7, 'Son', 1)
GO

-- ===================================================================== Postal code look-up
INSERT INTO tblCtcAddrLookup (Country, PostalCode, AddrP1, AddrP2, AddrP3, AddrP4) VALUES ('Singapore', '560123', '123', '', 'Ang Mo Kio Avenue 3', '')
INSERT INTO tblCtcAddrLookup (Country, PostalCode, AddrP1, AddrP2, AddrP3, AddrP4) VALUES ('Singapore', '238874', '391', '', 'Orchard Road', 'Ngee Ann City')
INSERT INTO tblCtcAddrLookup (Country, PostalCode, AddrP1, AddrP2, AddrP3, AddrP4) VALUES ('Singapore', '018956', '10', '', 'Bayfront Avenue', 'Marina Bay Sands')
INSERT INTO tblCtcAddrLookup (Country, PostalCode, AddrP1, AddrP2, AddrP3, AddrP4) VALUES ('Singapore', '049483', '1', '', 'Church Street', 'Church Building')
GO

-- ===================================================================== Look-ups (tblCtcLookup)
-- List controls fill from the category named by their ID (rblTitle: Title; Membership's MemberType, Status).
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Title', 'Mr', 'Mr', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Title', 'Mrs', 'Mrs', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Title', 'Ms', 'Ms', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Title', 'Mdm', 'Mdm', 4)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Title', 'Dr', 'Dr', 5)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Title', 'Rev', 'Rev', 6)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Title', 'Ps', 'Ps', 7)
GO
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'Singapore', 'Singapore', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'Malaysia', 'Malaysia', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'Indonesia', 'Indonesia', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'Philippines', 'Philippines', 4)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'China', 'China', 5)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'India', 'India', 6)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'Myanmar', 'Myanmar', 7)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'Australia', 'Australia', 8)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'United Kingdom', 'United Kingdom', 9)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Countries', 'United States', 'United States', 10)
GO
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Singaporean', 'Singaporean', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Malaysian', 'Malaysian', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Indonesian', 'Indonesian', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Filipino', 'Filipino', 4)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Chinese', 'Chinese', 5)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Indian', 'Indian', 6)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Myanmar', 'Myanmar', 7)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'Australian', 'Australian', 8)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'British', 'British', 9)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Nationality', 'American', 'American', 10)
GO
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MaritalStatus', 'Single', 'Single', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MaritalStatus', 'Married', 'Married', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MaritalStatus', 'Separated', 'Separated', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MaritalStatus', 'Divorced', 'Divorced', 4)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MaritalStatus', 'Widowed', 'Widowed', 5)
GO
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MemberType', 'Member', 'Member', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MemberType', 'Associate Member', 'Associate Member', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('MemberType', 'Regular Attendee', 'Regular Attendee', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Status', 'Active', 'Active', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Status', 'Inactive', 'Inactive', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Status', 'Transferred Out', 'Transferred Out', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('Status', 'Deceased', 'Deceased', 4)
GO
-- Group listing on the profile pages: roles that are plain membership (no group link), leader roles per group
-- type and their title, roles whose group list is hidden, and roles that get the attendance form per group type.
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('isGroupMember', 'Member', 'Member', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('isGroupMember', 'Student', 'Student', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('islGroupLeader', 'Cell', 'Leader', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('islGroupLeader', 'Zone', 'Leader', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('islGroupLeader', 'District', 'Leader', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('islGroupLeader', 'Life Group', 'Leader', 4)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('iscGroupLeader', 'Cell', 'Cell Leader', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('iscGroupLeader', 'Zone', 'Zone Leader', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('iscGroupLeader', 'District', 'District Pastor', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('iscGroupLeader', 'Life Group', 'Life Group Leader', 4)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('HideRole', 'Visitor', 'Visitor', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('isAttendanceVisible', 'Leader', 'Cell', 1)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('isAttendanceVisible', 'Assistant Leader', 'Cell', 2)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('isAttendanceVisible', 'Leader', 'Life Group', 3)
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('isAttendanceVisible', 'Facilitator', 'Courses', 4)
GO
-- Role tags whose holders are contact admins (MyProfile_HOPE lets them edit any NRIC).
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES ('CtcAdminRoleTags', 'Admin\Contact Admin', 'Contact administrators', 1)
GO
