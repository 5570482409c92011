-- The security database: the users, settings and event log that every application shares.
CREATE TABLE DatabaseDescription (DatabaseType INT NOT NULL, Version INT NOT NULL)
GO
INSERT INTO DatabaseDescription (DatabaseType, Version) VALUES (2, 1)
GO
CREATE TABLE Settings (Name NVARCHAR(200) NOT NULL PRIMARY KEY, Value NVARCHAR(MAX))
GO
-- Password: the SHA-256 of the password's UTF-8 bytes, as lower-case hex (e.g. `printf %s pw | sha256sum`).
CREATE TABLE Users (
    UserId INT IDENTITY(1,1) PRIMARY KEY,
    Username NVARCHAR(100) NOT NULL,
    Password NVARCHAR(200) NOT NULL,
    CanSyncRead BIT NOT NULL DEFAULT 0,
    CanSyncWrite BIT NOT NULL DEFAULT 0)
GO
CREATE TABLE Events (
    EventId INT IDENTITY(1,1) PRIMARY KEY,
    EventDateUtc DATETIME NOT NULL,
    EventTypeId INT NOT NULL,
    EventGroupId INT NOT NULL,
    Description NVARCHAR(MAX),
    Status INT NOT NULL,
    IsSystemEvent BIT NOT NULL,
    MachineName NVARCHAR(100),
    ApplicationName NVARCHAR(100))
GO
