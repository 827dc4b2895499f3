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
INSERT INTO Tabs (PortalID, TabOrder, TabName, AuthorizedRoles, MobileTabName, ShowMobile, AccessRights) VALUES (1, 1, 'Home', 'All Users;', 'Home', 0, '')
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
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Custom Chart', 'DesktopModules/CustomChart.ascx')
GO
INSERT INTO ModuleDefinitions (PortalID, FriendlyName, DesktopSrc) VALUES (1, 'Organizations', 'DesktopModules/org_mgr.ascx')
GO
INSERT INTO Modules (TabID, ModuleDefID, ModuleOrder, PaneName, ModuleTitle, AuthorizedEditRoles, CacheTime, ShowMobile, AccessRights, IsFrame)
SELECT t.TabID, d.ModuleDefID, 1, 'LeftPane', 'Account Login', 'Admins;', 0, 0, '', 0
FROM Tabs t, ModuleDefinitions d WHERE t.TabName = 'Home' AND d.FriendlyName = 'Sign In'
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
