-- Creates the [StoryDestinations] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[StoryDestinations]', N'U') IS NULL
CREATE TABLE [dbo].[StoryDestinations] (
    [StoryReference] int NOT NULL,
    [DestinationReference] int NOT NULL,
    PRIMARY KEY ([StoryReference], [DestinationReference])
);
