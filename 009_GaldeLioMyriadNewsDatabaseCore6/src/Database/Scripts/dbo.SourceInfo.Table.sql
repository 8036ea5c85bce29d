-- Creates the [SourceInfo] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[SourceInfo]', N'U') IS NULL
CREATE TABLE [dbo].[SourceInfo] (
    [SourceId] int NOT NULL PRIMARY KEY,
    [ItemGuid] uniqueidentifier NULL,
    [Value] nvarchar(255) NULL,
    [LastCheckedDateUtc] datetime2 NULL,
    [LastRetrievalDateUtc] datetime2 NULL
);
