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
    DSRHrDueIn int NOT NULL,
    PayrollDaysBack int NOT NULL,
    PayrollHrDueIn int NOT NULL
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
