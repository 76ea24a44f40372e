-- The stand-in host's tables and the sample site's seed rows; run after the modules' scripts.
CREATE TABLE Users (UserID INTEGER PRIMARY KEY, PortalID INTEGER NOT NULL, Username TEXT NOT NULL UNIQUE, FullName TEXT NOT NULL, Email TEXT NOT NULL, Roles TEXT NOT NULL);
CREATE TABLE Tabs (TabID INTEGER PRIMARY KEY, PortalID INTEGER NOT NULL, TabName TEXT NOT NULL, AdministratorRoles TEXT NOT NULL);
CREATE TABLE Modules (ModuleID INTEGER PRIMARY KEY, TabID INTEGER NOT NULL, TabModuleID INTEGER NOT NULL, PortalID INTEGER NOT NULL, ModuleTitle TEXT NOT NULL);
CREATE TABLE ModuleControls (ControlKey TEXT PRIMARY KEY, ControlSrc TEXT NOT NULL, EditOnly BIT NOT NULL);
CREATE TABLE ModuleSettings (ModuleID INTEGER, SettingName TEXT, SettingValue TEXT, PRIMARY KEY (ModuleID, SettingName));
CREATE TABLE TabModuleSettings (TabModuleID INTEGER, SettingName TEXT, SettingValue TEXT, PRIMARY KEY (TabModuleID, SettingName));
CREATE TABLE Files (FileId INTEGER PRIMARY KEY, PortalID INTEGER NOT NULL, Folder TEXT NOT NULL, FileName TEXT NOT NULL);
CREATE TABLE Categories (CategoryId INTEGER PRIMARY KEY, PortalID INTEGER NOT NULL, Name TEXT NOT NULL);

INSERT INTO Users VALUES (1, 0, 'admin', 'Site Administrator', 'admin@example.com', 'Administrators;Registered Users'),
    (2, 0, 'author', 'Ann Author', 'author@example.com', 'Registered Users;Authors');
INSERT INTO Tabs VALUES (1, 0, 'Home', 'Administrators;Authors'), (2, 0, 'News', 'Administrators;Authors');
INSERT INTO Modules VALUES (1, 1, 11, 0, 'Articles'), (2, 2, 12, 0, 'News Articles');
INSERT INTO ModuleControls VALUES ('', 'DesktopModules/Articles/ArticleList.ascx', 0), ('Details', 'DesktopModules/Articles/ArticleDetails.ascx', 0),
    ('Edit', 'DesktopModules/Articles/EditArticle.ascx', 1), ('Settings', 'DesktopModules/Articles/Settings.ascx', 1);
INSERT INTO Files VALUES (1, 0, 'Images/', 'harbour.png'), (2, 0, 'Images/', 'meadow.png');
INSERT INTO Categories VALUES (1, 0, 'News'), (2, 0, 'Sport'), (3, 0, 'Travel');

INSERT INTO Articles (PortalId, ModuleId, UserId, Title, Description, Article, Keywords, ImageFile, Categories, Featured, Authed, PublishDate, CreatedDate) VALUES
    (0, 1, 2, 'Boats in the harbour', 'The summer fleet is back.', '<p>Forty boats came in this week.</p>', 'harbour, boats', 'FileID=1', '1,3', 1, 1, datetime('now', 'localtime', '-3 days'), datetime('now', 'localtime', '-3 days')),
    (0, 1, 1, 'Cup final', 'Read the match report.', 'external:http://example.com/cup-final', 'football', '', '2', 0, 1, datetime('now', 'localtime', '-2 days'), datetime('now', 'localtime', '-2 days')),
    (0, 1, 1, 'More on the news page', 'See the other tab.', 'internal:2', '', '', '1', 0, 1, datetime('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days')),
    (0, 2, 2, 'Spring in the meadow', 'Flowers everywhere.', '<p>The meadow is in bloom.</p>', 'meadow', 'FileID=2', '3', 1, 1, datetime('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days'));
