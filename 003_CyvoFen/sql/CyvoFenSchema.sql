-- CyvoFen data database (appSetting "CyvoFenConnectionString"): the version table that the
-- portal's start checks read.

CREATE TABLE tblVersion (
    version float NOT NULL
)
GO
INSERT INTO tblVersion (version) VALUES (1.1)
GO
