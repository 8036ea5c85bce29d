-- Creates the [StoryPriorities] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[StoryPriorities]', N'U') IS NULL
CREATE TABLE [dbo].[StoryPriorities] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [BackColour] int NOT NULL DEFAULT 0
);
