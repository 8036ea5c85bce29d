-- Creates the [DatabaseSettings] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[DatabaseSettings]', N'U') IS NULL
CREATE TABLE [dbo].[DatabaseSettings] (
    [Item] nvarchar(255) NOT NULL PRIMARY KEY,
    [StringValue] nvarchar(max) NULL,
    [NumericValue] float NULL
);
