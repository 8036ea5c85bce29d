-- Brings the [Sources] table of a database older than 6.00021 up to date: the columns that the
-- news library reads from it since then. Written for this build.
IF COL_LENGTH(N'dbo.Sources', N'LastStoryId') IS NULL
    ALTER TABLE [dbo].[Sources] ADD [LastStoryId] int NULL;
IF COL_LENGTH(N'dbo.Sources', N'LastSuccessfulImportDateUtc') IS NULL
    ALTER TABLE [dbo].[Sources] ADD [LastSuccessfulImportDateUtc] datetime2 NULL;
IF COL_LENGTH(N'dbo.Sources', N'LastModifiedDateUtc') IS NULL
    ALTER TABLE [dbo].[Sources] ADD [LastModifiedDateUtc] datetime2 NULL;
