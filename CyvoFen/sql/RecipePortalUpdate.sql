-- The update of the portal database, which the portal's Utilities.Versioning applies. Each part, from
-- its "-- SQL_..." line to the next one, is one of the portal's update resources (My.Resources of
-- CyvoFen): first the tables, then the procedures, versioned as "(TYPE name, version n)"
-- (Versioning makes one again when the Version extended property it keeps on the object is older).

-- SQL_Portal_UpdateScript: the tables of the announcements and documents procedures below, made when
-- they are missing.
IF OBJECT_ID(N'Announcements', N'U') IS NULL
CREATE TABLE Announcements (
    ItemID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ModuleID int NOT NULL,
    CreatedByUser nvarchar(100) NULL,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    Title nvarchar(150) NULL,
    Description nvarchar(2000) NULL,
    ExpireDate datetime NULL
)
GO
IF OBJECT_ID(N'Documents', N'U') IS NULL
CREATE TABLE Documents (
    ItemID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ModuleID int NOT NULL,
    CreatedByUser nvarchar(100) NULL,
    CreatedDate datetime NOT NULL DEFAULT GETDATE(),
    FileFriendlyName nvarchar(150) NULL,
    FileNameUrl nvarchar(250) NULL,
    Category nvarchar(50) NULL
)
GO

-- SQL_Versioned_Portal_GetAnnouncements (PROCEDURE GetAnnouncements, version 1): a module's
-- announcements that have not expired, the newest first.
IF OBJECT_ID(N'GetAnnouncements', N'P') IS NOT NULL DROP PROCEDURE GetAnnouncements
GO
CREATE PROCEDURE GetAnnouncements
    @ModuleID int
AS
SELECT ItemID, CreatedByUser, CreatedDate, Title, Description, ExpireDate
FROM Announcements
WHERE ModuleID = @ModuleID AND (ExpireDate IS NULL OR ExpireDate > GETDATE())
ORDER BY CreatedDate DESC
GO

-- SQL_Versioned_Portal_GetDocuments (PROCEDURE GetDocuments, version 1): a module's documents, by
-- category and name.
IF OBJECT_ID(N'GetDocuments', N'P') IS NOT NULL DROP PROCEDURE GetDocuments
GO
CREATE PROCEDURE GetDocuments
    @ModuleID int
AS
SELECT ItemID, CreatedByUser, CreatedDate, FileFriendlyName, FileNameUrl, Category
FROM Documents
WHERE ModuleID = @ModuleID
ORDER BY Category, FileFriendlyName
GO
