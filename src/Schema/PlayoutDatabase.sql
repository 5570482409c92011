-- A playout database: its stations, settings, locations, history, media and logs.
CREATE TABLE DatabaseDescription (DatabaseType INT NOT NULL, Version INT NOT NULL)
GO
INSERT INTO DatabaseDescription (DatabaseType, Version) VALUES (1, 1)
GO
-- Named settings; StationId 0 holds the database's own, other ids a station's.
CREATE TABLE Settings (
    StationId INT NOT NULL,
    Name NVARCHAR(200) NOT NULL,
    Value NVARCHAR(MAX),
    PRIMARY KEY (StationId, Name))
GO
-- AttributesStationId names the station whose attributes (e.g. categories) this one uses; 0 is its own.
CREATE TABLE Stations (
    StationId INT NOT NULL PRIMARY KEY,
    StationName NVARCHAR(100) NOT NULL,
    StationReference NVARCHAR(100),
    StationType INT NOT NULL DEFAULT 1,
    IsEnabled BIT NOT NULL DEFAULT 1,
    ParentStationId INT NOT NULL DEFAULT 0,
    AttributesStationId INT NOT NULL DEFAULT 0)
GO
INSERT INTO Stations (StationId, StationName, StationReference) VALUES (1, 'Station 1', 'STATION1')
GO
CREATE TABLE Locations (
    LocationId INT IDENTITY(1,1) PRIMARY KEY,
    MachineName NVARCHAR(100) NOT NULL,
    SoftwareType INT NOT NULL,
    SoftwareVersion NVARCHAR(50),
    ProfileName NVARCHAR(100),
    Description NVARCHAR(200),
    LastSeenUtc DATETIME NOT NULL)
GO
CREATE TABLE History (
    HistoryId INT IDENTITY(1,1) PRIMARY KEY,
    EventDateUtc DATETIME NOT NULL,
    StationId INT NOT NULL,
    EventTypeId INT NOT NULL,
    EventGroupId INT NOT NULL,
    Description NVARCHAR(MAX),
    Status INT NOT NULL,
    LocationId INT NOT NULL)
GO
-- Media items; each one's audio (and image) are files in the media folder named from MediaId.
-- Dates are UTC; ExpiryDateUtc NULL means the item never expires. ContentExists: 0 unknown, 1 yes, 2 no.
-- RunStartDateUtc/RunEndDateUtc (NULL: no limit) bound when the item may be played; HourRestrictions
-- is kept as imported; Copyright holds the copyright fields as JSON, e.g. {"ISRC":"..."}.
CREATE TABLE Media (
    MediaId INT NOT NULL PRIMARY KEY,
    ItemType INT NOT NULL,
    Title NVARCHAR(200) NOT NULL,
    Artist NVARCHAR(200),
    ExternalReference NVARCHAR(100),
    MediaLocation NVARCHAR(MAX),
    LengthMs INT NOT NULL,
    AddedDateUtc DATETIME NOT NULL,
    EditedDateUtc DATETIME NOT NULL,
    ExpiryDateUtc DATETIME,
    ContentExists INT NOT NULL,
    ImageFile NVARCHAR(MAX),
    Album NVARCHAR(200),
    Description NVARCHAR(MAX),
    DisplayAs NVARCHAR(200),
    Year INT NOT NULL DEFAULT 0,
    IsSweeper BIT NOT NULL DEFAULT 0,
    RunStartDateUtc DATETIME,
    RunEndDateUtc DATETIME,
    HourRestrictions NVARCHAR(200),
    Copyright NVARCHAR(MAX))
GO
CREATE INDEX IX_Media_ExternalReference ON Media (ExternalReference)
GO
-- Attributes of media items as a station sees them (AttributesStationId: the station whose
-- attributes they are). AttributeType: 1 category, 2 type, 3 gender, 4 era, 5 characteristic;
-- Value is the category (type, ...) number. An item may hold several of one type.
CREATE TABLE ItemAttributes (
    MediaId INT NOT NULL,
    AttributesStationId INT NOT NULL,
    AttributeType INT NOT NULL,
    Value INT NOT NULL,
    PRIMARY KEY (MediaId, AttributesStationId, AttributeType, Value))
GO
-- A station's log. ItemSequence = the UTC hour as yyyyMMddHH * 10000 + the item's index in the hour;
-- index 0 is the hour-start item, which alone uses AdvertsMerged. ReferenceLength is in seconds.
-- EditedDateUtc: when the hour was last written, so that replication can tell the newer side's hour.
CREATE TABLE LogItems (
    StationId INT NOT NULL,
    ItemSequence BIGINT NOT NULL,
    ItemType INT NOT NULL,
    MediaId INT NOT NULL DEFAULT 0,
    ExternalReference NVARCHAR(100),
    Title NVARCHAR(200),
    Artist NVARCHAR(200),
    ReferenceDateTimeUtc DATETIME NOT NULL,
    ReferenceLength FLOAT,
    AdvertsMerged BIT NOT NULL DEFAULT 0,
    EditedDateUtc DATETIME,
    PRIMARY KEY (StationId, ItemSequence))
GO
-- A station's scheduling presets: named sets of choices for ScheduleLog; the one with IsDefault is
-- used when none is named or the named one isn't there. EmptyHoursOnly: hours that hold items are
-- kept, otherwise every hour of the range is scheduled anew.
CREATE TABLE SchedulePresets (
    StationId INT NOT NULL,
    PresetName NVARCHAR(100) NOT NULL,
    IsDefault BIT NOT NULL DEFAULT 0,
    EmptyHoursOnly BIT NOT NULL DEFAULT 1,
    PRIMARY KEY (StationId, PresetName))
GO
-- Adverts that a station's own scheduler places (Scheduling.ScheduleAdverts): the advert's media
-- item plays PlaysPerDay times a day from FirstDay to LastDay, in the hours FirstHour to LastHour
-- (local time, both included).
CREATE TABLE AdvertBookings (
    BookingId INT IDENTITY(1,1) PRIMARY KEY,
    StationId INT NOT NULL,
    MediaId INT NOT NULL,
    FirstDay DATETIME NOT NULL,
    LastDay DATETIME NOT NULL,
    FirstHour INT NOT NULL DEFAULT 0,
    LastHour INT NOT NULL DEFAULT 23,
    PlaysPerDay INT NOT NULL)
GO
-- Stored connections to other playout systems (e.g. to replicate with), the connection as JSON:
-- {"ConnectByProfile":true,"ProfileName":"Profile2","DatabaseName":"Playout2"} or
-- {"ComputerAddress":"127.0.0.1","ComputerPort":6947,"Username":"sync","Password":"..."}, with
-- "IsEnabled" and "FullReplication" (both true unless given). ConnectionType 1: a playout system.
CREATE TABLE Connections (
    ConnectionType INT NOT NULL,
    ConnectionNumber INT NOT NULL,
    Settings NVARCHAR(MAX) NOT NULL,
    PRIMARY KEY (ConnectionType, ConnectionNumber))
GO
