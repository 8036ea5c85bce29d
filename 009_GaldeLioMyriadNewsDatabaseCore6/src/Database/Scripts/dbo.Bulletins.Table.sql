-- Creates the [Bulletins] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[Bulletins]', N'U') IS NULL
CREATE TABLE [dbo].[Bulletins] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Title] nvarchar(255) NULL,
    [Category] int NOT NULL DEFAULT 0,
    [BulletinTime] int NOT NULL DEFAULT 0,
    [BulletinType] int NOT NULL DEFAULT 0,
    [CreatedUtc] datetime2 NULL,
    [LastModifiedUtc] datetime2 NULL,
    [UsedCount] int NOT NULL DEFAULT 0,
    [UsedHistory] nvarchar(max) NULL,
    [ImportAdverts] int NULL,
    [StationDatabase] nvarchar(255) NULL,
    [PadList] nvarchar(max) NULL,
    [RecordMediaId] int NULL,
    [MaxRecordingLength] int NOT NULL DEFAULT 0,
    [PostRecordingTasks] nvarchar(max) NULL,
    [PadPauses] int NOT NULL DEFAULT 0,
    [Locked] bit NOT NULL DEFAULT 0
);
