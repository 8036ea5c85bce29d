-- Creates the [EditHistory] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[EditHistory]', N'U') IS NULL
CREATE TABLE [dbo].[EditHistory] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ItemType] int NOT NULL,
    [ItemReference] int NOT NULL,
    [ActionDateUtc] datetime2 NOT NULL,
    [ComputerName] nvarchar(255) NULL,
    [LoginName] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL
);
