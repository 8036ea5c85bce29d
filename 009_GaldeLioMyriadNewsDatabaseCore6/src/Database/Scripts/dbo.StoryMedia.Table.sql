-- Creates the [StoryMedia] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[StoryMedia]', N'U') IS NULL
CREATE TABLE [dbo].[StoryMedia] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StoryReference] int NOT NULL,
    [MediaId] int NOT NULL,
    [Position] int NOT NULL DEFAULT 0
);
