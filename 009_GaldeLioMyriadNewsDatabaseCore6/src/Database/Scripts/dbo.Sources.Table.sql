-- Creates the [Sources] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[Sources]', N'U') IS NULL
CREATE TABLE [dbo].[Sources] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SourceName] nvarchar(255) NULL,
    [ConfigurationFile] nvarchar(1024) NULL,
    [IsEnabled] bit NOT NULL DEFAULT 1,
    [CaptureRangeStart] int NOT NULL DEFAULT 9501,
    [CaptureRangeEnd] int NOT NULL DEFAULT 9999,
    [LastCheckedDateUtc] datetime2 NULL,
    [LastModifiedDateUtc] datetime2 NULL,
    [LastStoryId] int NULL,
    [LastSuccessfulImportDateUtc] datetime2 NULL
);
