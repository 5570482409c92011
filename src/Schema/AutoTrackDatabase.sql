-- An older media database, which ImportMediaInfoFromAutoTrack reads (it has no DatabaseDescription
-- table; its Songs and Links tables tell what it is). Songs holds the songs, Links every other
-- item; both have the same columns. HDReference is the media id the item's audio has (as text,
-- e.g. '00123'). Dates are local time. Category, Type, Gender and Era are numbers (0: none);
-- Characteristics is a list of numbers, e.g. '2,5'. HourRestrictions is passed on as it is.
CREATE TABLE Songs (
    HDReference NVARCHAR(20),
    Title NVARCHAR(200),
    Artists NVARCHAR(200),
    Description NVARCHAR(MAX),
    DisplayAs NVARCHAR(200),
    Album NVARCHAR(200),
    Category INT,
    Type INT,
    Gender INT,
    Era INT,
    Characteristics NVARCHAR(200),
    IsSweeper BIT,
    Year INT,
    StartDate DATETIME,
    EndDate DATETIME,
    HourRestrictions NVARCHAR(200),
    CRTitle NVARCHAR(200), CRISRC NVARCHAR(50), CRLicense NVARCHAR(200), CRLyricist NVARCHAR(200),
    CRComposer NVARCHAR(200), CRPerformer NVARCHAR(200), CRPromoter NVARCHAR(200), CRPublisher NVARCHAR(200),
    CRRecordLabel NVARCHAR(200), CRRecordingNumber NVARCHAR(50), CRCustom1 NVARCHAR(200), CRCustom2 NVARCHAR(200), CRCustom3 NVARCHAR(200),
    OriginallyAddedDate DATETIME,
    LastEditedDate DATETIME)
GO
CREATE TABLE Links (
    HDReference NVARCHAR(20),
    Title NVARCHAR(200),
    Artists NVARCHAR(200),
    Description NVARCHAR(MAX),
    DisplayAs NVARCHAR(200),
    Album NVARCHAR(200),
    Category INT,
    Type INT,
    Gender INT,
    Era INT,
    Characteristics NVARCHAR(200),
    IsSweeper BIT,
    Year INT,
    StartDate DATETIME,
    EndDate DATETIME,
    HourRestrictions NVARCHAR(200),
    CRTitle NVARCHAR(200), CRISRC NVARCHAR(50), CRLicense NVARCHAR(200), CRLyricist NVARCHAR(200),
    CRComposer NVARCHAR(200), CRPerformer NVARCHAR(200), CRPromoter NVARCHAR(200), CRPublisher NVARCHAR(200),
    CRRecordLabel NVARCHAR(200), CRRecordingNumber NVARCHAR(50), CRCustom1 NVARCHAR(200), CRCustom2 NVARCHAR(200), CRCustom3 NVARCHAR(200),
    OriginallyAddedDate DATETIME,
    LastEditedDate DATETIME)
GO
