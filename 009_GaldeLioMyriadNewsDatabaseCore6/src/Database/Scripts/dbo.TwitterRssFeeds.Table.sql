-- Creates the [TwitterRssFeeds] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[TwitterRssFeeds]', N'U') IS NULL
CREATE TABLE [dbo].[TwitterRssFeeds] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SourceId] int NOT NULL,
    [FeedType] int NOT NULL DEFAULT 0,
    [Source] nvarchar(1024) NULL,
    [Category] int NOT NULL DEFAULT 0,
    [Priority] int NOT NULL DEFAULT 0,
    [CaptureImages] bit NOT NULL DEFAULT 0,
    [LastValue] nvarchar(1024) NULL,
    [LastRetrievalUtc] datetime2 NULL
);
