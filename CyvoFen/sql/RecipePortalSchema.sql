-- Portal database (connection string "Portal", appSetting "ConnectionString"): portals, tabs,
-- modules and their definitions and settings, users and roles, the site's pane settings, the
-- version table and the Portal_* tables. Batches are separated by GO lines.

CREATE TABLE Portals (
    PortalID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PortalName nvarchar(128) NOT NULL,
    PortalImage nvarchar(256) NULL
)
GO
CREATE TABLE Tabs (
    TabID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PortalID int NOT NULL,
    TabOrder int NOT NULL DEFAULT 0,
    TabName nvarchar(50) NOT NULL,
    AuthorizedRoles nvarchar(256) NULL,
    MobileTabName nvarchar(50) NULL,
    ShowMobile bit NOT NULL DEFAULT 0,
    AccessRights nvarchar(1000) NULL
)
GO
CREATE TABLE ModuleDefinitions (
    ModuleDefID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PortalID int NOT NULL,
    FriendlyName nvarchar(128) NOT NULL,
    DesktopSrc nvarchar(256) NOT NULL,
    MobileSrc nvarchar(256) NULL
)
GO
CREATE TABLE Modules (
    ModuleID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TabID int NOT NULL,
    ModuleDefID int NOT NULL,
    ModuleOrder int NOT NULL DEFAULT 0,
    PaneName nvarchar(50) NOT NULL,
    ModuleTitle nvarchar(256) NULL,
    AuthorizedEditRoles nvarchar(256) NULL,
    CacheTime int NOT NULL DEFAULT 0,
    ShowMobile bit NOT NULL DEFAULT 0,
    AccessRights nvarchar(1000) NULL,
    IsFrame bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE ModuleSettings (
    ModuleID int NOT NULL,
    SettingName nvarchar(50) NOT NULL,
    SettingValue nvarchar(1500) NULL
)
GO
CREATE TABLE Users (
    UserID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    Password nvarchar(64) NULL,
    Email nvarchar(100) NOT NULL UNIQUE
)
GO
CREATE TABLE Roles (
    RoleID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PortalID int NOT NULL,
    RoleName nvarchar(50) NOT NULL
)
GO
CREATE TABLE UserRoles (
    UserID int NOT NULL,
    RoleID int NOT NULL
)
GO
-- Site settings: the panes of each tab. Named panes have Row and Column 0, grid panes below
-- ContentPane count both from 1. IfEmpty is '', 'Hide' or 'Pad'.
CREATE TABLE Panes (
    TabId int NOT NULL,
    PaneName nvarchar(50) NOT NULL,
    [Row] int NOT NULL DEFAULT 0,
    [Column] int NOT NULL DEFAULT 0,
    Align nvarchar(10) NULL,
    VAlign nvarchar(10) NULL,
    width nvarchar(10) NULL,
    height nvarchar(10) NULL,
    BGColor nvarchar(20) NULL,
    IfEmpty nvarchar(10) NULL,
    IsFrame bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE tblVersion (
    version float NOT NULL
)
GO
INSERT INTO tblVersion (version) VALUES (1.0)
GO
CREATE TABLE Portal_UserLog (
    UserName nvarchar(100) NULL,
    LogTime datetime NOT NULL,
    LogInOrOut int NOT NULL
)
GO
CREATE TABLE Portal_CommitStatus (
    ModuleId int NOT NULL,
    DSRDaysBack int NOT NULL,
    DSRHrDueIn datetime NOT NULL,
    PayrollDaysBack int NOT NULL,
    PayrollHrDueIn datetime NOT NULL
)
GO
CREATE TABLE Portal_UserPasswordCats (
    PasswordCatID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PasswordCatTitle nvarchar(100) NOT NULL
)
GO
CREATE TABLE Portal_UserCatPasswords (
    UserID int NOT NULL,
    PasswordCatID int NOT NULL,
    UserName nvarchar(50) NULL,
    Password nvarchar(50) NULL
)
GO
-- The portal's users under the name the organisation code reads them by.
CREATE VIEW Portal_Users AS
SELECT UserID, Name, Email FROM Users
GO
-- A user's own user name and password for each password category (ManageUsers, TaskListDB).
CREATE PROCEDURE Portal_GetUserPasswordCats
AS
SELECT PasswordCatID, PasswordCatTitle FROM Portal_UserPasswordCats ORDER BY PasswordCatTitle, PasswordCatID
GO
CREATE PROCEDURE Portal_GetUserPasswordDataByUserID
    @UserID int,
    @PasswordCatID int
AS
SELECT UserName, Password FROM Portal_UserCatPasswords WHERE UserID = @UserID AND PasswordCatID = @PasswordCatID
GO
CREATE PROCEDURE Portal_AddUserPasswordData
    @UserID int,
    @PasswordCatID int,
    @UserName varchar(50),
    @Password varchar(50)
AS
INSERT INTO Portal_UserCatPasswords (UserID, PasswordCatID, UserName, Password) VALUES (@UserID, @PasswordCatID, @UserName, @Password)
GO
CREATE PROCEDURE Portal_UpdateUserPasswordData
    @UserID int,
    @PasswordCatID int,
    @UserName varchar(50),
    @Password varchar(50)
AS
UPDATE Portal_UserCatPasswords SET UserName = @UserName, Password = @Password WHERE UserID = @UserID AND PasswordCatID = @PasswordCatID
GO
-- Organisations: types, organisations (and the organisations they contain), roles, rights, the
-- rights a role grants or lets infer, and users' roles in organisations; read through the views
-- below (PortalGlobals.RolesAndRights).
CREATE TABLE OrgTypes (
    OrgTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    Description nvarchar(256) NULL,
    OrgTypeCode nvarchar(50) NULL,
    OrgMembersType int NULL,
    Deleted bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Orgs (
    OrgID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    OrgTypeID int NOT NULL,
    Name nvarchar(100) NOT NULL,
    Description nvarchar(256) NULL,
    OrgCode nvarchar(50) NULL,
    Deleted bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE OrgMemberOrgs (
    OrgID int NOT NULL,
    MemberOrgID int NOT NULL
)
GO
CREATE TABLE OrgRoles (
    OrgRoleID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    OrgTypeID int NOT NULL,
    Name nvarchar(50) NOT NULL,
    Description nvarchar(256) NULL,
    RoleCode nvarchar(50) NULL,
    IsInferrable bit NOT NULL DEFAULT 0,
    Deleted bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE OrgRights (
    OrgRightID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    OrgTypeID int NOT NULL,
    Name nvarchar(50) NOT NULL,
    Description nvarchar(256) NULL,
    RightsCode nvarchar(50) NULL,
    IsInferrable bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE OrgRoleRights (
    OrgRoleID int NOT NULL,
    OrgRightID int NOT NULL
)
GO
CREATE TABLE OrgRoleInferredRights (
    OrgRoleID int NOT NULL,
    OrgRightID int NOT NULL
)
GO
CREATE TABLE UserOrgRoles (
    UserID int NOT NULL,
    OrgID int NOT NULL,
    OrgRoleID int NOT NULL
)
GO
CREATE VIEW OrgTypesView AS
SELECT OrgTypeID, Name, Description, OrgTypeCode, OrgMembersType, Deleted FROM OrgTypes
GO
CREATE VIEW OrgsView AS
SELECT OrgID, OrgTypeID, Name, Description, OrgCode, Deleted FROM Orgs
GO
CREATE VIEW OrgRolesView AS
SELECT r.OrgRoleID, r.OrgTypeID, t.Name AS OrgTypeName, r.Name, r.Description, r.RoleCode, r.IsInferrable, r.Deleted
FROM OrgRoles r INNER JOIN OrgTypes t ON t.OrgTypeID = r.OrgTypeID
GO
CREATE VIEW OrgRightsView AS
SELECT OrgRightID, OrgTypeID, Name, Description, RightsCode, IsInferrable FROM OrgRights
GO
CREATE VIEW OrgRoleRightsView AS
SELECT OrgRoleID, OrgRightID FROM OrgRoleRights
GO
CREATE VIEW OrgRoleInferredRightsView AS
SELECT OrgRoleID, OrgRightID FROM OrgRoleInferredRights
GO
CREATE VIEW UserOrgRolesView AS
SELECT UserID, OrgID, OrgRoleID FROM UserOrgRoles
GO
CREATE VIEW OrgMemberOrgsView AS
SELECT m.OrgID, m.MemberOrgID, p.OrgCode AS ParentOrgCode, c.OrgCode AS ChildOrgCode
FROM OrgMemberOrgs m INNER JOIN Orgs p ON p.OrgID = m.OrgID INNER JOIN Orgs c ON c.OrgID = m.MemberOrgID
GO
-- Every organisation with the ones it contains at any depth.
CREATE VIEW OrgAllMemberOrgsView AS
WITH AllMembers (ParentOrgID, MemberOrgID) AS (
    SELECT OrgID, MemberOrgID FROM OrgMemberOrgs
    UNION ALL
    SELECT a.ParentOrgID, m.MemberOrgID FROM AllMembers a INNER JOIN OrgMemberOrgs m ON m.OrgID = a.MemberOrgID
)
SELECT a.ParentOrgID, p.OrgCode AS ParentOrgCode, pt.OrgTypeCode AS ParentOrgTypeCode,
    a.MemberOrgID, c.OrgCode AS MemberOrgCode, ct.OrgTypeCode AS MemberOrgTypeCode
FROM AllMembers a
INNER JOIN Orgs p ON p.OrgID = a.ParentOrgID INNER JOIN OrgTypes pt ON pt.OrgTypeID = p.OrgTypeID
INNER JOIN Orgs c ON c.OrgID = a.MemberOrgID INNER JOIN OrgTypes ct ON ct.OrgTypeID = c.OrgTypeID
GO
-- The business modules: a user's rights in organisations, through the roles the user holds
-- there, and the inferrable rights that a role held in an organisation lets the user infer in the
-- organisations it contains at any depth (column 7, OrgCode, is what CommitGrid compares with a
-- unit number); the contacts of
-- Contacts modules; the reports of the reports viewer (ReportsViewerDB), with the report server's
-- address up to its query string in URLPrefix and the flags of the dates, rollups and ranges
-- that each report takes.
CREATE VIEW ViewAllUserRightsInfo AS
SELECT uor.UserID, o.OrgTypeID, o.OrgID, r.OrgRightID, t.OrgTypeCode, r.RightsCode, o.Name AS OrgName, o.OrgCode
FROM UserOrgRoles uor
INNER JOIN Orgs o ON o.OrgID = uor.OrgID
INNER JOIN OrgTypes t ON t.OrgTypeID = o.OrgTypeID
INNER JOIN OrgRoleRights rr ON rr.OrgRoleID = uor.OrgRoleID
INNER JOIN OrgRights r ON r.OrgRightID = rr.OrgRightID
WHERE o.Deleted = 0
UNION
SELECT uor.UserID, o.OrgTypeID, o.OrgID, r.OrgRightID, t.OrgTypeCode, r.RightsCode, o.Name AS OrgName, o.OrgCode
FROM UserOrgRoles uor
INNER JOIN OrgAllMemberOrgsView m ON m.ParentOrgID = uor.OrgID
INNER JOIN Orgs o ON o.OrgID = m.MemberOrgID
INNER JOIN OrgTypes t ON t.OrgTypeID = o.OrgTypeID
INNER JOIN OrgRoleInferredRights ir ON ir.OrgRoleID = uor.OrgRoleID
INNER JOIN OrgRights r ON r.OrgRightID = ir.OrgRightID AND r.OrgTypeID = o.OrgTypeID
WHERE o.Deleted = 0 AND r.IsInferrable = 1
GO
CREATE TABLE Contacts (
    ItemID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ModuleID int NOT NULL,
    Name nvarchar(50) NOT NULL,
    Role nvarchar(100) NULL,
    Email nvarchar(100) NULL,
    Contact1 nvarchar(250) NULL,
    Contact2 nvarchar(250) NULL
)
GO
CREATE TABLE Portal_Reports (
    ReportID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Title nvarchar(100) NOT NULL,
    URLPrefix nvarchar(500) NOT NULL,
    busestartandenddates bit NOT NULL DEFAULT 0,
    buseenddate bit NOT NULL DEFAULT 0,
    busedatetoproc bit NOT NULL DEFAULT 0,
    bAll bit NOT NULL DEFAULT 0,
    bRegion bit NOT NULL DEFAULT 0,
    bDistrict bit NOT NULL DEFAULT 0,
    bUnit bit NOT NULL DEFAULT 0,
    bDateSelect bit NOT NULL DEFAULT 0,
    bDay bit NOT NULL DEFAULT 0,
    bWeek bit NOT NULL DEFAULT 0,
    bFlashPayPeriod bit NOT NULL DEFAULT 0,
    bCommitedPayPeriod bit NOT NULL DEFAULT 0,
    bPeriod bit NOT NULL DEFAULT 0,
    bQuarter bit NOT NULL DEFAULT 0
)
GO
-- Message center: messages that users post, who receives them (a user, or the holders
-- of an organisation role: OrgID and OrgRoleID, 0 for any) and the recipients' responses (an
-- empty body is an acknowledgement). The procedures return the new row's id.
CREATE TABLE Messages (
    MessageID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PosterUserID int NOT NULL,
    Subject nvarchar(256) NULL,
    Body nvarchar(4000) NOT NULL,
    DatePosted datetime NOT NULL DEFAULT GETDATE(),
    ShowFromDate datetime NOT NULL,
    ShowTillDate datetime NOT NULL,
    IsAckRequired bit NOT NULL DEFAULT 0,
    IsReplyAllowed bit NOT NULL DEFAULT 0,
    IsReplyRequired bit NOT NULL DEFAULT 0,
    IsCancelled bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE MessageRecipients (
    MessageRecipientID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MessageID int NOT NULL,
    RecipientUserID int NOT NULL DEFAULT 0,
    OrgID int NOT NULL DEFAULT 0,
    OrgRoleID int NOT NULL DEFAULT 0,
    IsReplyRequired bit NOT NULL DEFAULT 0,
    IsReplyAllowed bit NOT NULL DEFAULT 0,
    IsAckRequired bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE MessageResponses (
    MessageResponseID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MessageID int NOT NULL,
    ResponderUserID int NOT NULL,
    Subject nvarchar(256) NULL,
    Body nvarchar(4000) NOT NULL DEFAULT '',
    ResponseDate datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE VIEW MessageResponsesView AS
SELECT r.MessageID, r.MessageResponseID, m.PosterUserID, r.ResponderUserID, u.Name AS ResponderName, r.Subject, r.Body,
    r.ResponseDate, m.ShowTillDate
FROM MessageResponses r INNER JOIN Messages m ON m.MessageID = r.MessageID INNER JOIN Portal_Users u ON u.UserID = r.ResponderUserID
GO
-- The messages the user posted or receives, while their show dates hold. CanAck: a recipient who
-- has not acknowledged it yet; CanReply: a recipient.
CREATE PROCEDURE GetMessagesForUser
    @UserID int
AS
SELECT m.MessageID, m.PosterUserID, u.Name AS PosterName, m.Subject, m.Body, m.DatePosted, m.ShowFromDate, m.ShowTillDate,
    m.IsAckRequired, m.IsReplyAllowed, m.IsReplyRequired, m.IsCancelled,
    CASE WHEN m.PosterUserID <> @UserID AND NOT EXISTS (SELECT * FROM MessageResponses r
        WHERE r.MessageID = m.MessageID AND r.ResponderUserID = @UserID AND r.Body = '') THEN 1 ELSE 0 END AS CanAck,
    CASE WHEN m.PosterUserID <> @UserID THEN 1 ELSE 0 END AS CanReply
FROM Messages m INNER JOIN Portal_Users u ON u.UserID = m.PosterUserID
WHERE m.ShowFromDate <= GETDATE() AND m.ShowTillDate >= GETDATE()
    AND (m.PosterUserID = @UserID OR EXISTS (SELECT * FROM MessageRecipients mr WHERE mr.MessageID = m.MessageID
        AND (mr.RecipientUserID = @UserID OR (mr.RecipientUserID = 0 AND EXISTS (SELECT * FROM UserOrgRoles o WHERE o.UserID = @UserID
            AND (mr.OrgID = 0 OR o.OrgID = mr.OrgID) AND (mr.OrgRoleID = 0 OR o.OrgRoleID = mr.OrgRoleID))))))
GO
CREATE PROCEDURE sp_Message_Create
    @UserID int,
    @Subject varchar(256),
    @Body varchar(4000),
    @ShowFromDate varchar(30),
    @ShowTillDate varchar(30),
    @IsAckRequired bit,
    @IsReplyAllowed bit,
    @IsReplyRequired bit
AS
INSERT INTO Messages (PosterUserID, Subject, Body, DatePosted, ShowFromDate, ShowTillDate, IsAckRequired, IsReplyAllowed, IsReplyRequired, IsCancelled)
VALUES (@UserID, @Subject, @Body, GETDATE(), CONVERT(datetime, @ShowFromDate), CONVERT(datetime, @ShowTillDate), @IsAckRequired, @IsReplyAllowed, @IsReplyRequired, 0)
RETURN SCOPE_IDENTITY()
GO
CREATE PROCEDURE sp_MessageRecipient_Create
    @MessageID int,
    @RecipientUserID int,
    @OrgID int,
    @OrgRoleID int,
    @IsReplyRequired bit,
    @IsReplyAllowed bit,
    @IsAckRequired bit
AS
INSERT INTO MessageRecipients (MessageID, RecipientUserID, OrgID, OrgRoleID, IsReplyRequired, IsReplyAllowed, IsAckRequired)
VALUES (@MessageID, @RecipientUserID, @OrgID, @OrgRoleID, @IsReplyRequired, @IsReplyAllowed, @IsAckRequired)
RETURN SCOPE_IDENTITY()
GO
CREATE PROCEDURE sp_MessageResponse_Create
    @MessageID int,
    @UserID int,
    @Subject varchar(256),
    @Body varchar(4000)
AS
INSERT INTO MessageResponses (MessageID, ResponderUserID, Subject, Body, ResponseDate) VALUES (@MessageID, @UserID, @Subject, ISNULL(@Body, ''), GETDATE())
RETURN SCOPE_IDENTITY()
GO
CREATE PROCEDURE sp_Message_Edit
    @MessageID int,
    @Body varchar(4000)
AS
UPDATE Messages SET Body = @Body WHERE MessageID = @MessageID
RETURN @MessageID
GO
-- A deleted message is cancelled: it no longer shows to anyone.
CREATE PROCEDURE sp_Message_Delete
    @MessageID int
AS
UPDATE Messages SET IsCancelled = 1 WHERE MessageID = @MessageID
GO
-- The organisation manager (org_mgr and its editors): types, organisations and the ones they
-- contain, roles, rights, the rights a role grants or lets infer, and users' roles in
-- organisations. Create procedures return the new row's id. Types and organisations are marked
-- deleted; a type that still has organisations is refused. A role's update keeps the description
-- and code that it is given empty. A right's code is unique.
CREATE PROCEDURE sp_OrgType_Create
    @Name varchar(50),
    @Description varchar(256),
    @OrgMembersType int,
    @OrgTypeCode varchar(50)
AS
INSERT INTO OrgTypes (Name, Description, OrgTypeCode, OrgMembersType, Deleted) VALUES (@Name, @Description, @OrgTypeCode, @OrgMembersType, 0)
RETURN SCOPE_IDENTITY()
GO
CREATE PROCEDURE sp_OrgType_Update
    @OrgTypeID int,
    @Name varchar(50),
    @Description varchar(256),
    @OrgTypeCode varchar(50)
AS
UPDATE OrgTypes SET Name = @Name, Description = @Description, OrgTypeCode = @OrgTypeCode WHERE OrgTypeID = @OrgTypeID
GO
CREATE PROCEDURE sp_OrgType_Delete
    @OrgTypeID int
AS
IF EXISTS (SELECT * FROM Orgs WHERE OrgTypeID = @OrgTypeID AND Deleted = 0)
BEGIN
    RAISERROR('The organization type has organizations', 16, 1)
    RETURN
END
UPDATE OrgTypes SET Deleted = 1 WHERE OrgTypeID = @OrgTypeID
GO
CREATE PROCEDURE sp_Org_Create
    @Name varchar(100),
    @Description varchar(256),
    @OrgTypeID int,
    @OrgCode varchar(50)
AS
INSERT INTO Orgs (OrgTypeID, Name, Description, OrgCode, Deleted) VALUES (@OrgTypeID, @Name, @Description, @OrgCode, 0)
RETURN SCOPE_IDENTITY()
GO
CREATE PROCEDURE sp_Org_Update
    @OrgID int,
    @Name varchar(100),
    @Description varchar(256),
    @OrgCode varchar(50)
AS
UPDATE Orgs SET Name = @Name, Description = @Description, OrgCode = @OrgCode WHERE OrgID = @OrgID
GO
CREATE PROCEDURE sp_Org_Delete
    @OrgID int
AS
UPDATE Orgs SET Deleted = 1 WHERE OrgID = @OrgID
DELETE FROM OrgMemberOrgs WHERE OrgID = @OrgID OR MemberOrgID = @OrgID
GO
CREATE PROCEDURE sp_OrgMemberOrg_Add
    @OrgID int,
    @MemberOrgID int
AS
IF NOT EXISTS (SELECT * FROM OrgMemberOrgs WHERE OrgID = @OrgID AND MemberOrgID = @MemberOrgID)
    INSERT INTO OrgMemberOrgs (OrgID, MemberOrgID) VALUES (@OrgID, @MemberOrgID)
GO
CREATE PROCEDURE sp_OrgMemberOrg_Remove
    @OrgID int,
    @MemberOrgID int
AS
DELETE FROM OrgMemberOrgs WHERE OrgID = @OrgID AND MemberOrgID = @MemberOrgID
GO
CREATE PROCEDURE sp_OrgRole_Create
    @Name varchar(50),
    @Description varchar(256),
    @OrgTypeID int,
    @RoleCode varchar(50)
AS
INSERT INTO OrgRoles (OrgTypeID, Name, Description, RoleCode, IsInferrable, Deleted) VALUES (@OrgTypeID, @Name, @Description, @RoleCode, 0, 0)
RETURN SCOPE_IDENTITY()
GO
CREATE PROCEDURE sp_OrgRole_Update
    @OrgRoleID int,
    @Name varchar(50),
    @Description varchar(256),
    @RoleCode varchar(50),
    @IsInferrable bit
AS
UPDATE OrgRoles SET Name = @Name, Description = ISNULL(NULLIF(@Description, ''), Description),
    RoleCode = ISNULL(NULLIF(@RoleCode, ''), RoleCode), IsInferrable = @IsInferrable
WHERE OrgRoleID = @OrgRoleID
GO
CREATE PROCEDURE sp_OrgRole_Delete
    @OrgRoleID int
AS
DELETE FROM OrgRoleRights WHERE OrgRoleID = @OrgRoleID
DELETE FROM OrgRoleInferredRights WHERE OrgRoleID = @OrgRoleID
DELETE FROM UserOrgRoles WHERE OrgRoleID = @OrgRoleID
DELETE FROM OrgRoles WHERE OrgRoleID = @OrgRoleID
GO
CREATE PROCEDURE sp_OrgRight_Create
    @Name varchar(50),
    @Description varchar(256),
    @RightsCode varchar(50),
    @IsInferrable bit,
    @OrgTypeID int
AS
IF EXISTS (SELECT * FROM OrgRights WHERE RightsCode = @RightsCode)
BEGIN
    RAISERROR('The right code is already used', 16, 1)
    RETURN
END
INSERT INTO OrgRights (OrgTypeID, Name, Description, RightsCode, IsInferrable) VALUES (@OrgTypeID, @Name, @Description, @RightsCode, @IsInferrable)
RETURN SCOPE_IDENTITY()
GO
CREATE PROCEDURE sp_OrgRight_Update
    @OrgRightID int,
    @Name varchar(50),
    @Description varchar(256),
    @RightsCode varchar(50),
    @IsInferrable bit
AS
IF EXISTS (SELECT * FROM OrgRights WHERE RightsCode = @RightsCode AND OrgRightID <> @OrgRightID)
BEGIN
    RAISERROR('The right code is already used', 16, 1)
    RETURN
END
UPDATE OrgRights SET Name = @Name, Description = @Description, RightsCode = @RightsCode, IsInferrable = @IsInferrable WHERE OrgRightID = @OrgRightID
GO
CREATE PROCEDURE sp_OrgRight_Delete
    @OrgRightID int
AS
DELETE FROM OrgRoleRights WHERE OrgRightID = @OrgRightID
DELETE FROM OrgRoleInferredRights WHERE OrgRightID = @OrgRightID
DELETE FROM OrgRights WHERE OrgRightID = @OrgRightID
GO
CREATE PROCEDURE sp_OrgRoleRight_Add
    @OrgRoleID int,
    @OrgRightID int
AS
IF NOT EXISTS (SELECT * FROM OrgRoleRights WHERE OrgRoleID = @OrgRoleID AND OrgRightID = @OrgRightID)
    INSERT INTO OrgRoleRights (OrgRoleID, OrgRightID) VALUES (@OrgRoleID, @OrgRightID)
GO
CREATE PROCEDURE sp_OrgRoleRight_Remove
    @OrgRoleID int,
    @OrgRightID int
AS
DELETE FROM OrgRoleRights WHERE OrgRoleID = @OrgRoleID AND OrgRightID = @OrgRightID
GO
CREATE PROCEDURE sp_OrgRoleInferredRight_Add
    @OrgRoleID int,
    @OrgRightID int
AS
IF NOT EXISTS (SELECT * FROM OrgRoleInferredRights WHERE OrgRoleID = @OrgRoleID AND OrgRightID = @OrgRightID)
    INSERT INTO OrgRoleInferredRights (OrgRoleID, OrgRightID) VALUES (@OrgRoleID, @OrgRightID)
GO
CREATE PROCEDURE sp_OrgRoleInferredRight_Remove
    @OrgRoleID int,
    @OrgRightID int
AS
DELETE FROM OrgRoleInferredRights WHERE OrgRoleID = @OrgRoleID AND OrgRightID = @OrgRightID
GO
CREATE PROCEDURE sp_UserOrgRoles_Add
    @UserID int,
    @OrgRoleID int,
    @OrgID int
AS
IF NOT EXISTS (SELECT * FROM UserOrgRoles WHERE UserID = @UserID AND OrgRoleID = @OrgRoleID AND OrgID = @OrgID)
    INSERT INTO UserOrgRoles (UserID, OrgID, OrgRoleID) VALUES (@UserID, @OrgID, @OrgRoleID)
GO
CREATE PROCEDURE sp_UserOrgRoles_Remove
    @UserID int,
    @OrgRoleID int,
    @OrgID int
AS
DELETE FROM UserOrgRoles WHERE UserID = @UserID AND OrgRoleID = @OrgRoleID AND OrgID = @OrgID
GO
