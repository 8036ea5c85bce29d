-- Creates the [SendTo] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[SendTo]', N'U') IS NULL
CREATE TABLE [dbo].[SendTo] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(255) NULL,
    [FileType] int NOT NULL DEFAULT 0,
    [ItemType] int NOT NULL DEFAULT 0,
    [FilePath] nvarchar(1024) NULL,
    [FilenameFormat] nvarchar(255) NULL,
    [FilenamePrefix] nvarchar(255) NULL,
    [FilenameSuffix] nvarchar(255) NULL,
    [FormatString] nvarchar(255) NULL
);
