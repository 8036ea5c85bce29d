-- Creates the [StoryAttachments] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[StoryAttachments]', N'U') IS NULL
CREATE TABLE [dbo].[StoryAttachments] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StoryReference] int NOT NULL,
    [ImageFilename] nvarchar(1024) NOT NULL,
    [Position] int NOT NULL DEFAULT 0
);
