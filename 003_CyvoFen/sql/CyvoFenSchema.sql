-- CyvoFen data database (appSetting "CyvoFenConnectionString"): the version table that the
-- portal's start checks read, and the units.

CREATE TABLE tblVersion (
    version float NOT NULL
)
GO
INSERT INTO tblVersion (version) VALUES (1.1)
GO
-- The units (restaurants); Unit_Key is the unit's organisation (OrgID) in the portal database.
CREATE TABLE Dim_Unit (
    Unit_Key int NOT NULL PRIMARY KEY,
    Unit_Number nvarchar(20) NULL,
    Unit_Description nvarchar(100) NULL,
    Unit_Shortname nvarchar(50) NULL,
    Unit_Region nvarchar(50) NULL,
    Unit_District nvarchar(50) NULL,
    Unit_Comp_Date datetime NULL,
    Unit_Close_Date datetime NULL,
    CompanyCode int NULL
)
GO
