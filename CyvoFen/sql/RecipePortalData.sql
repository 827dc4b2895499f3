-- Seed data of the portal database: one portal, the Admins role, the admin user (password
-- "admin", stored as PortalSecurity.Encrypt gives it), the Home and Admin tabs with their panes,
-- the module definitions of the portal's module controls and the modules on the tabs.

INSERT INTO Portals (PortalName, PortalImage) VALUES ('CyvoFen Portal', '')
GO
INSERT INTO Roles (PortalID, RoleName) VALUES (1, 'Admins')
GO
INSERT INTO Users (Name, Password, Email) VALUES ('Administrator', '8C6976E5B5410415BDE908BD4DEE15DFB167A9C873FC4BB8A81F6F2AB448A918', 'admin')
GO
INSERT INTO UserRoles (UserID, RoleID)
SELECT u.UserID, r.RoleID FROM Users u, Roles r WHERE u.Email = 'admin' AND r.RoleName = 'Admins'
GO
INSERT INTO Tabs (PortalID, TabOrder, TabName, AuthorizedRoles, MobileTabName, ShowMobile, AccessRights) VALUES (1, 1, 'Home', 'All Users;Admins;', 'Home', 0, '')
GO
INSERT INTO Tabs (PortalID, TabOrder, TabName, AuthorizedRoles, MobileTabName, ShowMobile, AccessRights) VALUES (1, 3, 'Admin', 'Admins;', 'Admin', 0, '')
GO
INSERT INTO Panes (TabId, PaneName, [Row], [Column], Align, VAlign, width, height, BGColor, IfEmpty, IsFrame)
SELECT TabID, 'LeftPane', 0, 0, '', 'top', '200', '', '', 'Hide', 0 FROM Tabs
GO
INSERT INTO Panes (TabId, PaneName, [Row], [Column], Align, VAlign, width, height, BGColor, IfEmpty, IsFrame)
SELECT TabID, 'ContentPane', 0, 0, '', 'top', '', '', '', '', 0 FROM Tabs
GO
INSERT INTO Panes (TabId, PaneName, [Row], [Column], Align, VAlign, width, height, BGColor, IfEmpty, IsFrame)
SELECT TabID, 'RightPane', 0, 0, '', 'top', '200', '', '', 'Hide', 0 FROM Tabs
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Sign In', 'DesktopModules/Signin.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Recipe Viewer', 'RecipeModules/RecipeModule.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Message Center', 'DesktopModules/messagecenter.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Commit Status', 'DesktopModules/CommitGrid.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Contacts', 'DesktopModules/Contacts.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Reports Viewer', 'DesktopModules/RV.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Custom Grid', 'DesktopModules/CustomGrid.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Custom Chart', 'DesktopModules/chart.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Organizations', 'DesktopModules/org_mgr.ascx')
GO
INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame)
SELECT t.TabID, d.ModuleDefID, 1, 'LeftPane', 'Account Login', 'Admins;', 0, 0, '', 0
FROM Tabs t, ModuleDefinitions d WHERE t.TabName = 'Home' AND d.FriendlyName = 'Sign In'
GO
-- The recipe module on the Home tab; its recipe system and viewer groups are chosen on its edit page
-- (the empty Guid is "<None>").
INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame)
SELECT t.TabID, d.ModuleDefID, 1, 'ContentPane', 'Recipes', 'Admins;', 0, 0, '', 0
FROM Tabs t, ModuleDefinitions d WHERE t.TabName = 'Home' AND d.FriendlyName = 'Recipe Viewer'
GO
INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue)
SELECT m.ModuleID, s.SettingName, '00000000-0000-0000-0000-000000000000'
FROM Modules m, (SELECT 'RecipeSystem' AS SettingName UNION ALL SELECT 'ViewerGroup1' UNION ALL SELECT 'ViewerGroup2'
    UNION ALL SELECT 'ViewerGroup3' UNION ALL SELECT 'ViewerGroup4' UNION ALL SELECT 'ViewerGroup5' UNION ALL SELECT 'ViewerGroup6'
    UNION ALL SELECT 'ViewerGroup7' UNION ALL SELECT 'ViewerGroup8' UNION ALL SELECT 'ViewerGroup9' UNION ALL SELECT 'ViewerGroup10') s
WHERE m.ModuleTitle = 'Recipes'
GO
-- The business modules, on the Home tab for signed-in users (access right -3:0:0): their
-- definitions, the modules, the charts' settings and the commit grid's due rules (sales due the
-- day after by 10:00, payroll within 14 days by 12:00).
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Sales Hot List', 'DesktopModules/SalesHotList.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Alerts', 'DesktopModules/alerts.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Daily Sales Flash', 'DesktopModules/DailySalesFlash.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Sales Graph', 'DesktopModules/salesgraph.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Labor Graph', 'DesktopModules/laborgraph.ascx')
GO
INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame)
SELECT t.TabID, d.ModuleDefID,
    CASE d.FriendlyName WHEN 'Commit Status' THEN 2 WHEN 'Daily Sales Flash' THEN 3 WHEN 'Sales Graph' THEN 4 WHEN 'Labor Graph' THEN 5
        WHEN 'Sales Hot List' THEN 6 WHEN 'Alerts' THEN 7 WHEN 'Reports Viewer' THEN 8 ELSE 9 END,
    'ContentPane', d.FriendlyName, 'Admins;', 0, 0, '-3:0:0;', 0
FROM Tabs t, ModuleDefinitions d
WHERE t.TabName = 'Home' AND d.FriendlyName IN ('Commit Status', 'Daily Sales Flash', 'Sales Graph', 'Labor Graph', 'Sales Hot List', 'Alerts', 'Reports Viewer', 'Contacts')
GO
INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue)
SELECT m.ModuleID, s.SettingName, CASE WHEN s.SettingName = 'TopLeftLabel' AND m.ModuleTitle = 'Labor Graph' THEN 'Labor hours by labor center' ELSE s.SettingValue END
FROM Modules m, (
    SELECT 'ChartWidth' AS SettingName, '420' AS SettingValue UNION ALL SELECT 'ChartHeight', '240'
    UNION ALL SELECT 'LeftMargin', '55' UNION ALL SELECT 'RightMargin', '10' UNION ALL SELECT 'TopMargin', '22' UNION ALL SELECT 'BottomMargin', '36'
    UNION ALL SELECT 'HorizontalGap', '8' UNION ALL SELECT 'FontFace', 'Arial' UNION ALL SELECT 'FontSize', '8'
    UNION ALL SELECT 'AxisColor', 'black' UNION ALL SELECT 'AxisFontColor', 'black' UNION ALL SELECT 'MarginsBGColor', 'white' UNION ALL SELECT 'ChartBGColor', 'white'
    UNION ALL SELECT 'ColumnChartColors', 'lightgreen;lightyellow;powderblue' UNION ALL SELECT 'LineChartColors', 'red;blue;orange'
    UNION ALL SELECT 'TopLeftLabel', 'Net sales by day part' UNION ALL SELECT 'BottomCenterLabel', 'Weeks ending'
) s
WHERE m.ModuleTitle IN ('Sales Graph', 'Labor Graph')
GO
INSERT INTO Portal_CommitStatus (ModuleId, DSRDaysBack, DSRHrDueIn, PayrollDaysBack, PayrollHrDueIn)
SELECT ModuleID, 1, '1900-01-01 10:00', 14, '1900-01-01 12:00' FROM Modules WHERE ModuleTitle = 'Commit Status'
GO
-- The message center on the Home tab, for signed-in users (access right "authenticated"),
-- showing sent and received messages; it can be zoomed.
INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame)
SELECT t.TabID, d.ModuleDefID, 1, 'ContentPane', 'Messages', 'Admins;', 0, 0, '-3:0:0;', 0
FROM Tabs t, ModuleDefinitions d WHERE t.TabName = 'Home' AND d.FriendlyName = 'Message Center'
GO
INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue)
SELECT m.ModuleID, 'MailBox', 'both' FROM Modules m WHERE m.ModuleTitle = 'Messages'
GO
INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue)
SELECT m.ModuleID, 'Zoomable', 'True' FROM Modules m WHERE m.ModuleTitle = 'Messages'
GO
-- The organisation manager on the Admin tab.
INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame)
SELECT t.TabID, d.ModuleDefID, 1, 'ContentPane', 'Organizations', 'Admins;', 0, 0, '', 0
FROM Tabs t, ModuleDefinitions d WHERE t.TabName = 'Admin' AND d.FriendlyName = 'Organizations'
GO
