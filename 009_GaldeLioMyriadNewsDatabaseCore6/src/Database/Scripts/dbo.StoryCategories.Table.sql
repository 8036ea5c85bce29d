-- Creates the [StoryCategories] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[StoryCategories]', N'U') IS NULL
CREATE TABLE [dbo].[StoryCategories] (
    [ItemNumber] int NOT NULL PRIMARY KEY,
    [ParentItemNumber] int NOT NULL DEFAULT 0,
    [SortKey] int NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [BackColour] int NOT NULL DEFAULT 16777215,
    [ForeColour] int NOT NULL DEFAULT 0,
    [KillHours] int NOT NULL DEFAULT 0,
    [ArchiveHours] int NOT NULL DEFAULT 0,
    [UserLong] int NOT NULL DEFAULT 0,
    [WriteToScriptFile] int NULL,
    [IconReference] nvarchar(255) NULL,
    [DefaultCategoryKey] int NULL,
    -- GetNextChildStoryCategoryReference and the category count name the number and the parent's number so.
    [Reference] AS [ItemNumber],
    [ParentReference] AS [ParentItemNumber]
);
