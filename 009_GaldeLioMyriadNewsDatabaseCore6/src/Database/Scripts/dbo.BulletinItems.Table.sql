-- Creates the [BulletinItems] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[BulletinItems]', N'U') IS NULL
CREATE TABLE [dbo].[BulletinItems] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BulletinReference] int NOT NULL,
    [Position] int NOT NULL DEFAULT 0,
    [ItemReference] int NOT NULL DEFAULT 0,
    [ItemType] int NOT NULL DEFAULT 0,
    [ReferenceTime] int NOT NULL DEFAULT 0,
    [AudioDuration] int NOT NULL DEFAULT 0,
    [Locked] bit NOT NULL DEFAULT 0,
    [BulletinAmends] nvarchar(max) NULL
);
